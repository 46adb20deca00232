' Holds one typed key value together with its property descriptor. Equality and hashing combine
' the two, and a value that is itself a key, or an object holding one, flattens into that key's
' elements.
Imports System.Collections.Generic

Public Class DataKeyElement(Of TValue)
    Inherits DataKeyElement

    ''' <summary>
    ''' The private constructor leaves GetElement as the only factory, so the fields are set just
    ''' once, at creation.
    ''' </summary>
    Private Sub New()
    End Sub
    Private m_Value As TValue
    Public ReadOnly Property Value() As TValue
        Get
            Return m_Value
        End Get
    End Property

    Public Shared Function GetElement(propertyDescriptor As BusinessEntityPropertyDescriptor, value As TValue) As DataKeyElement(Of TValue)
        Return New DataKeyElement(Of TValue)() With {
            .m_PropertyDescriptor = propertyDescriptor,
            .m_Value = value
        }
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Me Then
            Return True
        Else
            Dim other As DataKeyElement(Of TValue) = TryCast(obj, DataKeyElement(Of TValue))
            If other Is Nothing Then
                Return False
            Else
                ' Both parts must match: the same value under a different property gives a
                ' different element.
                Return Object.Equals(PropertyDescriptor, other.PropertyDescriptor) And _
                    Object.Equals(Value, other.Value)
            End If
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' A Nothing value hashes as 0, but the descriptor must not be Nothing.
        Return Me.PropertyDescriptor.GetHashCode() Xor If(Me.Value Is Nothing, 0, Me.Value.GetHashCode())
    End Function

    Public Overrides Function GetValue() As Object
        Return Value
    End Function

    Public Overrides Function GetElementsOfElement() As IEnumerable(Of DataKeyElement)
        ' A value that holds a key through IDataKey, or is itself a DataKey, is expanded
        ' recursively; for example, an entity value keyed by a single Guid yields that Guid
        ' element instead of this one.
        Dim primaryKeyContainer As IDataKey = TryCast(Value, IDataKey)
        Dim primaryKey As DataKey = If(primaryKeyContainer IsNot Nothing, primaryKeyContainer.DataKey, TryCast(Value, DataKey))

        If primaryKey IsNot Nothing Then
            Return primaryKey.GetElements().SelectMany(Function(e) e.GetElementsOfElement())
        Else
            Return New DataKeyElement() {Me}
        End If
    End Function
End Class
