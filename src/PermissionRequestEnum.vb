''' <summary>
''' The kinds of request a permission answers. Values are bit flags: PermissionResponse attributes
''' and PaddedRequestConstants combine them (AddRemoveList = AddToList Or RemoveFromList).
''' </summary>
<Flags()>
Public Enum PermissionRequestEnum
    Create = 1
    Delete = 2
    Edit = 4
    View = 8
    [Get] = 16
    [Set] = 32
    Access = 64
    AddToList = 128
    RemoveFromList = 256
    AddReference = 512
End Enum
