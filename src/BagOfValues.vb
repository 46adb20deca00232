Imports System.Collections.Concurrent
''' <summary>
''' Mutable pair holder; Clear resets the fields of each item it takes.
''' </summary>
Public Class BagOfValuesItem2(Of TValue1, TValue2)
  Public Property Value1 As TValue1
  Public Property Value2 As TValue2
End Class
''' <summary>
''' Allows capturing of new values of two different types in any order and without waiting.
''' </summary>
Public Class ConcurrentBagOfValues(Of TValue1, TValue2)
  Inherits ConcurrentBag(Of BagOfValuesItem2(Of TValue1, TValue2))

  Public Sub Add(value1 As TValue1, value2 As TValue2)
    MyBase.Add(New BagOfValuesItem2(Of TValue1, TValue2) With {.Value1 = value1, .Value2 = value2})
  End Sub

  Public Sub Clear()
    ' Takes items one at a time until the bag reports empty, so items added by other threads
    ' meanwhile can be taken too.
    While Not Me.IsEmpty
      Dim trash As BagOfValuesItem2(Of TValue1, TValue2) = Nothing
      If MyBase.TryTake(trash) Then
        ' Any caller still holding this item sees its fields reset to their defaults.
        trash.Value1 = Nothing
        trash.Value2 = Nothing
      End If
    End While
  End Sub
End Class

Public Class BagOfValuesItem3(Of TValue1, TValue2, TValue3)
  Public Property Value1 As TValue1
  Public Property Value2 As TValue2
  Public Property Value3 As TValue3
End Class
''' <summary>
''' Allows capturing of new values of three different types in any order and without waiting.
''' </summary>
Public Class ConcurrentBagOfValues(Of TValue1, TValue2, TValue3)
  Inherits ConcurrentBag(Of BagOfValuesItem3(Of TValue1, TValue2, TValue3))

  Public Sub Add(value1 As TValue1, value2 As TValue2, value3 As TValue3)
    MyBase.Add(New BagOfValuesItem3(Of TValue1, TValue2, TValue3) With {.Value1 = value1, .Value2 = value2, .Value3 = value3})
  End Sub

  ''' <summary>
  ''' Same draining loop as the two-value bag.
  ''' </summary>
  Public Sub Clear()
    While Not Me.IsEmpty
      Dim trash As BagOfValuesItem3(Of TValue1, TValue2, TValue3) = Nothing
      If MyBase.TryTake(trash) Then
        trash.Value1 = Nothing
        trash.Value2 = Nothing
        trash.Value3 = Nothing
      End If
    End While
  End Sub
End Class
