''' <summary>
''' Builds two- and three-part composite keys by stacking one typed element per subclass on top of
''' the one-element key. Each override combines the base result with its own element, so element
''' lists, hash codes and equality build up down the inheritance chain. Equality first requires the
''' other object to be a key of the same shape, then defers to the base before comparing the added
''' element.
''' </summary>
Public Class DataKey(Of TKey1, TKey2)
  Inherits DataKey(Of TKey1)

  Public Property Element2 As DataKeyElement(Of TKey2)

#Region "Methods"

  Public Overrides Function GetElements() As IEnumerable(Of DataKeyElement)
    ' Union drops duplicates, so an element equal to one the base already supplied appears only
    ' once.
    Return MyBase.GetElements.Union( _
      Element2.GetElementsOfElement())
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return MyBase.GetHashCode Xor _
      Element2.GetHashCode
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Me Then Return True

    Dim key As DataKey(Of TKey1, TKey2) = TryCast(obj, DataKey(Of TKey1, TKey2))

    If key Is Nothing Then
      Return False
    Else
      ' Object.Equals treats two Nothing elements as equal, and And evaluates both sides, unlike
      ' AndAlso.
      Return MyBase.Equals(obj) And Object.Equals(Element2, key.Element2)
    End If

  End Function

#End Region

End Class

Public Class DataKey(Of TKey1, TKey2, TKey3)
  Inherits DataKey(Of TKey1, TKey2)

  Public Property Element3 As DataKeyElement(Of TKey3)

#Region "Methods"

  Public Overrides Function GetElements() As IEnumerable(Of DataKeyElement)
    Return MyBase.GetElements.Union( _
      Element3.GetElementsOfElement())
  End Function

  Public Overrides Function GetHashCode() As Integer
    ' The same Xor chaining means the three-part hash folds in all three elements' hashes.
    Return MyBase.GetHashCode Xor _
      Element3.GetHashCode
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Me Then Return True

    Dim key As DataKey(Of TKey1, TKey2, TKey3) = TryCast(obj, DataKey(Of TKey1, TKey2, TKey3))

    If key Is Nothing Then
      Return False
    Else
      ' MyBase.Equals is the two-part Equals, which compares Element2 and then the one-element
      ' base.
      Return MyBase.Equals(obj) And Object.Equals(Element3, key.Element3)
    End If

  End Function

#End Region

End Class
