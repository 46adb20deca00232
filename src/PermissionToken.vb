' An attribute that names a permission code and, on first request, finds the PermissionResponse
' attribute on that code's enum field.
Imports System
Imports System.Linq
Imports System.Reflection

Public MustInherit Class PermissionToken
	Inherits Attribute

	Public Sub New(permissionCode As PermissionCodeEnum)
		m_PermissionCode = permissionCode
	End Sub

	Public ReadOnly Property PermissionCode As PermissionCodeEnum
		Get
			Return m_PermissionCode
		End Get
	End Property
	Private m_PermissionCode As PermissionCodeEnum

	Public ReadOnly Property RespondToRequest As PermissionRequestEnum?
		Get
			Return m_RespondToRequest.Value
		End Get
	End Property
	''' <summary>
	''' Lazy runs the lookup once per token and caches the result, which is Nothing when no
	''' PermissionResponse is present.
	''' </summary>
	Private m_RespondToRequest As New Lazy(Of PermissionRequestEnum?)(Function() GetPermissionResponse())

	Private Function GetPermissionResponse() As PermissionRequestEnum?
		' The field is found by member name, so PermissionCode must be a named enum member.
		Dim permissionAttr = GetType(PermissionCodeEnum).GetField(PermissionCode.ToString).GetCustomAttributes(False).OfType(Of PermissionResponse).FirstOrDefault
		Return If(permissionAttr IsNot Nothing, permissionAttr.RespondToRequest, CType(Nothing, PermissionRequestEnum?))
	End Function

End Class
