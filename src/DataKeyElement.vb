''' <summary>
''' Base for one component of a DataKey: it carries the property descriptor the value belongs to,
''' while subclasses supply the boxed value and the flattened element list.
''' </summary>
Public MustInherit Class DataKeyElement

    Protected Sub New()
    End Sub

    Protected m_PropertyDescriptor As BusinessEntityPropertyDescriptor
    Public ReadOnly Property PropertyDescriptor() As BusinessEntityPropertyDescriptor
        Get
            Return m_PropertyDescriptor
        End Get
    End Property

    Public MustOverride Function GetValue() As Object
    Public MustOverride Function GetElementsOfElement() As System.Collections.Generic.IEnumerable(Of DataKeyElement)

End Class
