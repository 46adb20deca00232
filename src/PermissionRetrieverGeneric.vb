''' <summary>
''' Entities override only the request types they restrict. Every default returns Nothing, which
''' GetPermission turns into no permission.
''' </summary>
Public Class PermissionRetriever(Of TBusinessEntity As BusinessEntityBase)
    Inherits PermissionRetriever

    ''' <summary>
    ''' Sealed, so every call is routed through the typed overload. DirectCast throws
    ''' InvalidCastException when the entity is not a TBusinessEntity.
    ''' </summary>
    Public NotOverridable Overrides Function GetPermissionId(entity As BusinessEntityBase, request As PermissionRequestEnum, permissionAssister As PermissionAssister) As String
        ' DirectCast gives the argument the static type TBusinessEntity, so overload resolution
        ' picks the typed overload below; without the cast the call would resolve back to this
        ' method and recurse without end. The cast runs before the request is examined, so a wrong
        ' entity type fails for every request, even those whose handler returns Nothing.
        Return GetPermissionId(DirectCast(entity, TBusinessEntity), request, permissionAssister)
    End Function

    ''' <summary>
    ''' Public, so a caller already holding a typed entity can call it directly and skip the cast
    ''' above; the result is whatever the matching handler returns, unchanged.
    ''' </summary>
    Public Overloads Function GetPermissionId(entity As TBusinessEntity, request As PermissionRequestEnum, permissionAssister As PermissionAssister) As String
        Select Case request
            ' Access needs a MethodPermissionAssister and Set needs a PropertyPermissionAssister.
            ' Any other assister type throws InvalidCastException here.
            Case PermissionRequestEnum.Access : Return GetAccessPermissionId(entity, DirectCast(permissionAssister, MethodPermissionAssister))
            ' This handler and the others without a cast get the assister exactly as passed, so
            ' they accept any PermissionAssister subtype.
            Case PermissionRequestEnum.AddReference : Return GetAddReferencePermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.AddToList : Return GetAddToListPermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.Create : Return GetCreatePermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.Delete : Return GetDeletePermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.Edit : Return GetEditPermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.Get : Return GetGetPermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.RemoveFromList : Return GetRemoveFromListPermissionId(entity, permissionAssister)
            Case PermissionRequestEnum.Set : Return GetSetPermissionId(entity, DirectCast(permissionAssister, PropertyPermissionAssister))
            Case PermissionRequestEnum.View : Return GetViewPermissionId(entity, permissionAssister)
            ' A request value with no case here throws, so a new enum member needs its own case
            ' and handler.
            Case Else : Throw New NotImplementedException("Permission Request """ & request.ToString & """ not implemented.")
        End Select
    End Function

    ''' <summary>
    ''' Each handler returns Nothing until a subclass overrides it. A handler covers only its own
    ''' request, so overriding one leaves every other request at Nothing.
    ''' </summary>
    Protected Overridable Function GetAddReferencePermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The Set case has already narrowed the assister, so an override can use
    ''' PropertyPermissionAssister members without casting again.
    ''' </summary>
    Protected Overridable Function GetSetPermissionId(businessEntity As TBusinessEntity, permissionAssister As PropertyPermissionAssister) As String
        Return Nothing
    End Function

    Protected Overridable Function GetViewPermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    Protected Overridable Function GetCreatePermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    Protected Overridable Function GetDeletePermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    Protected Overridable Function GetEditPermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    Protected Overridable Function GetGetPermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' As with Set, the Access case casts the assister to MethodPermissionAssister before this is
    ''' called, so overrides receive it already typed.
    ''' </summary>
    Protected Overridable Function GetAccessPermissionId(businessEntity As TBusinessEntity, permissionAssister As MethodPermissionAssister) As String
        Return Nothing
    End Function

    Protected Overridable Function GetAddToListPermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' AddToList and RemoveFromList are dispatched separately, so overriding only AddToList leaves
    ''' removals returning Nothing.
    ''' </summary>
    Protected Overridable Function GetRemoveFromListPermissionId(businessEntity As TBusinessEntity, permissionAssister As PermissionAssister) As String
        Return Nothing
    End Function

End Class
