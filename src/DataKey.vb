' Models entity keys: DataKey exposes a key as a flat sequence of elements, and DataKey(Of TKey1)
' wraps one element whose equality and hash define key identity for dictionary lookups.
Imports System.Collections.Generic

<System.Diagnostics.DebuggerDisplay("Elements Values = {GetElementsValuesDebuggerDisplay}")> _
Public MustInherit Class DataKey
    Public MustOverride Function GetElements() As IEnumerable(Of DataKeyElement)

    Private Function GetElementsValuesDebuggerDisplay() As String
        ' Debugger display only: the flattened element values joined with commas.
        Return GetElements().ToCommaSeperatedString(Function(e) e.GetValue().ToString())
    End Function

    Public Function GetNewElement(Of TValue)(propertyDescriptor As BusinessEntityPropertyDescriptor, value As TValue) As DataKeyElement(Of TValue)
        Return DataKeyElement(Of TValue).GetElement(propertyDescriptor, value)
    End Function

End Class


Public Class DataKey(Of TKey1)
    Inherits DataKey

    Public Sub New()
    End Sub

    Public Property Element1() As DataKeyElement(Of TKey1)


#Region "DataKey Overrides"
    Public Overrides Function GetElements() As System.Collections.Generic.IEnumerable(Of DataKeyElement)
        ' Flattens nested keys, so a key made of another entity's key yields that key's elements.
        Return Me.Element1.GetElementsOfElement()
    End Function
#End Region


#Region "Object Overrides"

    ''' <summary>
    ''' Element1 must be set before the key is hashed or compared; Nothing here throws.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Element1.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Me Then
            Return True
        Else
            ' Keys with a different generic argument are never equal, even when their values
            ' match.
            Dim other As DataKey(Of TKey1) = TryCast(obj, DataKey(Of TKey1))
            If other Is Nothing Then
                Return False
            Else
                Return Object.Equals(Me.Element1, other.Element1)
            End If
        End If
    End Function

#End Region

End Class
