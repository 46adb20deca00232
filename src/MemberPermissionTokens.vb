''' <summary>
''' Three attribute classes tag properties, types (classes, structures and interfaces) and methods
''' with a PermissionCodeEnum value. Each passes the code straight to the PermissionToken base.
''' AllowMultiple lets one member carry several codes, one attribute instance per code.
''' </summary>
<System.AttributeUsage(System.AttributeTargets.Property, allowmultiple:=True)> _
Public Class PropertyPermissionToken
    Inherits PermissionToken

    Public Sub New(ByVal permissionCode As PermissionCodeEnum)
        MyBase.New(permissionCode)

    End Sub
End Class
<System.AttributeUsage(System.AttributeTargets.Class Or System.AttributeTargets.Struct Or System.AttributeTargets.Interface, allowmultiple:=True)> _
Public Class ClassPermissionToken
    Inherits PermissionToken

    Public Sub New(ByVal permissionCode As PermissionCodeEnum)
        MyBase.New(permissionCode)

    End Sub
End Class
<System.AttributeUsage(System.AttributeTargets.Method, allowmultiple:=True)> _
Public Class MethodPermissionToken
    Inherits PermissionToken

    Public Sub New(ByVal permissionCode As PermissionCodeEnum)
        MyBase.New(permissionCode)

    End Sub
End Class
