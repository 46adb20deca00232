' Adds two helpers for IList: one runs an action on each item together with its index, and one
' appends a sequence of items.
Imports System.Runtime.CompilerServices
<HideModuleName()>
Public Module IListExtensions

    <Extension()>
    Public Sub ForEachWithIndex(Of T)(ByVal thisList As IList(Of T), ByVal action As Action(Of T, Integer))
        For i As Integer = 0 To thisList.Count - 1
            action(thisList(i), i)
        Next
    End Sub

    <Extension()>
    Public Sub AddRange(Of T)(thisList As IList(Of T), items As IEnumerable(Of T))
        ' A concrete List(Of T) uses its own AddRange, while other IList types receive the items
        ' one at a time in order.
        If TypeOf thisList Is List(Of T) Then
            DirectCast(thisList, List(Of T)).AddRange(items)
            Return
        End If

        items.ToList.ForEach(Sub(x)
                                 thisList.Add(x)
                             End Sub)

    End Sub

End Module
