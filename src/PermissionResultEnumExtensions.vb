' Bit-flag helpers for PermissionResultEnum. Contains checks that every bit of the argument is
' set, Add sets those bits in place and Remove clears them.
#Region "Permission Result Methods"

Public Module PermissionResultEnumExtensions
  <System.Runtime.CompilerServices.Extension()>
  Public Function Contains(thisEnum As CsPermissionGroup.PermissionResultEnum, containsEnum As CsPermissionGroup.PermissionResultEnum) As Boolean
    ' A zero argument always returns True.
    Return (thisEnum And containsEnum) = containsEnum
  End Function
  Public Sub Add(ByRef thisEnum As CsPermissionGroup.PermissionResultEnum, addEnum As CsPermissionGroup.PermissionResultEnum)
    thisEnum = thisEnum Or addEnum
  End Sub
  Public Sub Remove(ByRef thisEnum As CsPermissionGroup.PermissionResultEnum, removeEnum As CsPermissionGroup.PermissionResultEnum)
    thisEnum = thisEnum And Not removeEnum
  End Sub
End Module

#End Region
