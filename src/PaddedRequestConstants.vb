''' <summary>
''' Module-level constants mirroring PermissionRequestEnum members, so callers can write Create or
''' View without the enum name. HideModuleName keeps the module name out of IntelliSense.
''' AddRemoveList alone is not a named member but the raw value 384 cast to the enum.
''' </summary>
<HideModuleName()>
Module PaddedRequestConstants
    Public Const Create As PermissionRequestEnum = PermissionRequestEnum.Create
    Public Const Delete As PermissionRequestEnum = PermissionRequestEnum.Delete
    Public Const Edit As PermissionRequestEnum = PermissionRequestEnum.Edit
    Public Const View As PermissionRequestEnum = PermissionRequestEnum.View
    Public Const [Get] As PermissionRequestEnum = PermissionRequestEnum.Get
    Public Const [Set] As PermissionRequestEnum = PermissionRequestEnum.Set
    Public Const Access As PermissionRequestEnum = PermissionRequestEnum.Access
    Public Const AddToList As PermissionRequestEnum = PermissionRequestEnum.AddToList
    Public Const RemoveFromList As PermissionRequestEnum = PermissionRequestEnum.RemoveFromList
    Public Const AddRemoveList As PermissionRequestEnum = CType(384, PermissionRequestEnum)
End Module
