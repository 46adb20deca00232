''' <summary>
''' One permission per PermissionCodeEnum member. The member names spell the tree with underscores:
''' Jobs_EditJobs is a child of Jobs. Each member has one shared instance, so permissions can be
''' compared with Is.
''' </summary>
Public Class CsPermission

    ''' <summary>
    ''' The dictionary is filled once, when the class is first used. Its keys are enum member names,
    ''' so string lookups are case-sensitive.
    ''' </summary>
    Private Shared ReadOnly m_Permissions As Dictionary(Of String, CsPermission) = CreatePermissions()

    Private Shared Function CreatePermissions() As Dictionary(Of String, CsPermission)
        Dim permissions As New Dictionary(Of String, CsPermission)
        ' All instances are created before any parent links are made, so each parent already
        ' exists when its children are linked.
        For Each code As PermissionCodeEnum In [Enum].GetValues(GetType(PermissionCodeEnum))
            permissions(code.ToString) = New CsPermission(code)
        Next
        For Each permission As CsPermission In permissions.Values
            ' The parent name is the text before the last underscore: Jobs_EditJobs gives Jobs. A
            ' name with no underscore, or only a leading one, gets no parent.
            Dim separator As Integer = permission.PermissionId.LastIndexOf("_"c)
            ' TryGetValue writes the parent field directly and leaves it Nothing when no member
            ' has that prefix. So A_B_C has no parent without A_B, even if A exists.
            If separator > 0 AndAlso permissions.TryGetValue(permission.PermissionId.Substring(0, separator), permission.m_ParentPermission) Then
                permission.m_ParentPermission.m_ChildrenPermissions.Add(permission)
            End If
        Next
        Return permissions
    End Function

    Private Sub New(code As PermissionCodeEnum)
        m_PermissionCode = code
    End Sub

    Public Shared Function GetPermissionFromCode(code As PermissionCodeEnum) As CsPermission
        Return GetPermissionFromCode(code.ToString)
    End Function

    Public Shared Function GetPermissionFromCode(permissionId As String) As CsPermission
        Dim permission As CsPermission = Nothing
        ' A Nothing or unknown id returns Nothing instead of throwing.
        If permissionId IsNot Nothing Then m_Permissions.TryGetValue(permissionId, permission)
        Return permission
    End Function

    Private ReadOnly m_PermissionCode As PermissionCodeEnum
    Public ReadOnly Property PermissionId As String
        Get
            Return m_PermissionCode.ToString
        End Get
    End Property

    Private m_ParentPermission As CsPermission
    Public ReadOnly Property ParentPermission As CsPermission
        Get
            Return m_ParentPermission
        End Get
    End Property

    Private ReadOnly m_ChildrenPermissions As New List(Of CsPermission)
    Public ReadOnly Property ChildrenPermissions As IEnumerable(Of CsPermission)
        Get
            Return m_ChildrenPermissions
        End Get
    End Property

End Class
