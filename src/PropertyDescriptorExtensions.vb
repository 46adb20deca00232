' Gives wrapped dynamic-entity descriptors' defined name through their own method, and any other
' descriptor's plain Name, so callers need not check the wrapping.
Imports System.ComponentModel

<HideModuleName()>
Public Module PropertyDescriptorExtensions

	<System.Runtime.CompilerServices.Extension()> _
		Public Function GetDefinedPropertyName(thisPropertyDescriptor As PropertyDescriptor) As String
		Dim wrappedDescriptor As DynamicEntity.WrappedPropertyDescriptor = TryCast(thisPropertyDescriptor, DynamicEntity.WrappedPropertyDescriptor)
		If wrappedDescriptor IsNot Nothing Then
			Return wrappedDescriptor.GetDefinedPropertyName()
		Else
			Return thisPropertyDescriptor.Name
		End If
	End Function

End Module
