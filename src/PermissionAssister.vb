' Carries the name, permission and request type of one permission check, with subclasses for
' properties (a value plus a flag for whether it was assigned), methods (an argument list) and
' classes. Permission comparisons match PermissionId against enum member names.
Imports System.Collections.Generic
Imports System

<DebuggerDisplayAttribute("PermissionID = {GetPermissionID}")> _
Public MustInherit Class PermissionAssister

	Public Function GetPermissionID() As String
		If Permission IsNot Nothing Then
			Return Permission.PermissionId
		Else
			' With no Permission, the DebuggerDisplay falls back to Object.ToString, which gives
			' the type name.
			Return MyBase.ToString
		End If
	End Function

	Public Sub New(name As String, permission As CsPermission, requestType As PermissionRequestEnum)
		m_Name = name
		m_Permission = permission
		m_RequestType = requestType
	End Sub

	Public ReadOnly Property Name As String
		Get
			Return m_Name
		End Get
	End Property
	Private m_Name As String

	Public ReadOnly Property Permission As CsPermission
		Get
			Return m_Permission
		End Get
	End Property
	Private m_Permission As CsPermission

	Public ReadOnly Property PermissionRequest As PermissionRequestEnum
		Get
			Return m_RequestType
		End Get
	End Property
	Private m_RequestType As PermissionRequestEnum

	Public Function PermissionIs(permissionCode As PermissionCodeEnum) As Boolean
		' Exact, case-sensitive match of the id against the enum member's name; Permission must
		' not be Nothing.
		Return String.Equals(Permission.PermissionId, permissionCode.ToString)
	End Function

	Public Function DoesPermissionInheritFrom(parentPermission As PermissionCodeEnum) As Boolean
		' Prefix match: a code named Admin matches ids Admin and AdminUsers; this also requires a
		' non-Nothing Permission.
		Return Permission.PermissionId.StartsWith(parentPermission.ToString)
	End Function

End Class

Public Class PropertyPermissionAssister
	Inherits PermissionAssister

	Public Sub New(name As String, permission As CsPermission, requestType As PermissionRequestEnum)
		MyBase.New(name, permission, requestType)
	End Sub

	Public ReadOnly Property IsValueSet As Boolean
		Get
			Return m_IsValueSet
		End Get
	End Property
	Private m_IsValueSet As Boolean

	Public Property Value As Object
		Get
			Return m_Value
		End Get
		Set(value As Object)
			m_Value = value
			' Set on any assignment, including Nothing, so an assigned Nothing can be told apart
			' from a value never given.
			m_IsValueSet = True
		End Set
	End Property
	Private m_Value As Object

End Class

Public Class MethodPermissionAssister
	Inherits PermissionAssister

	Public Sub New(name As String, permission As CsPermission, requestType As PermissionRequestEnum)
		MyBase.New(name, permission, requestType)

		' Starts empty rather than Nothing, so callers can add arguments at once.
		Me.Arguments = New List(Of Object)
	End Sub

	Public Property Arguments As List(Of Object)

End Class

Public Class ClassPermissionAssister
	Inherits PermissionAssister

	Public Sub New(name As String, permission As CsPermission, requestType As PermissionRequestEnum)
		MyBase.New(name, permission, requestType)
	End Sub

End Class
