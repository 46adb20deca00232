' Describes its columns from the first item's instance properties, or from the element type when
' the list is empty, and resolves sort keys through that same set.
Imports System.ComponentModel

Public Class DynamicEntityBindingList(Of TDynamicEntity As DynamicEntity)
    Inherits CsBindingList(Of TDynamicEntity)
    Implements ITypedList

    Public Function GetItemProperties(listAccessors() As PropertyDescriptor) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties

        If Me.Any Then
            Return TypeDescriptor.GetProperties(Me.First)
        Else
            Return TypeDescriptor.GetProperties(GetType(TDynamicEntity))
        End If

    End Function

    Public Function GetListName(listAccessors() As PropertyDescriptor) As String Implements ITypedList.GetListName

        Return Me.GetType.Name

    End Function


    Public Overrides Function GetPropertyDescriptor(propertyName As String) As PropertyDescriptor

        ' Case-insensitive lookup that follows the first item's descriptors whenever the list has
        ' items.
        Return Me.GetItemProperties(Nothing).Find(propertyName, True)

    End Function

End Class
