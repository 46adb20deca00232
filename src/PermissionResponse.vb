''' <summary>
''' Attribute that records, when constructed, which single permission request kind the marked code
''' responds to, exposed read-only through RespondToRequest.
''' </summary>
Public Class PermissionResponse
    Inherits Attribute

    Private m_RespondToRequests As PermissionRequestEnum

    Public Sub New(permissionRequest As PermissionRequestEnum)
        m_RespondToRequests = permissionRequest
    End Sub

    Public ReadOnly Property RespondToRequest() As PermissionRequestEnum
        Get
            Return m_RespondToRequests
        End Get
    End Property
End Class
