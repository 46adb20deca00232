''' <summary>
''' Base for looking up permissions: subclasses supply a permission code for an entity and request,
''' and GetPermission resolves a non-empty code through CsPermission.GetPermissionFromCode,
''' returning Nothing otherwise. GetPermissionId is called twice per successful lookup.
''' </summary>
Public MustInherit Class PermissionRetriever
    Public MustOverride Function GetPermissionId(entity As BusinessEntityBase, request As PermissionRequestEnum, permissionAssister As PermissionAssister) As String

    Public Function GetPermission(entity As BusinessEntityBase, request As PermissionRequestEnum, permissionAssister As PermissionAssister) As CsPermission
        If Not String.IsNullOrEmpty(GetPermissionId(entity, request, permissionAssister)) Then
            Return CsPermission.GetPermissionFromCode(GetPermissionId(entity, request, permissionAssister))
        End If
        Return Nothing
    End Function
End Class
