Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

<HideModuleName()>
Public Module IEnumerableExtensions

    <Extension()>
    Public Function ForEach(Of TSource)(source As IEnumerable(Of TSource), action As Action(Of TSource)) As IEnumerable(Of TSource)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If action Is Nothing Then Throw New ArgumentNullException("action")

        ' Runs eagerly, and the same source is returned, so a lazy source is enumerated again
        ' by any later call.
        For Each item As TSource In source
            action(item)
        Next

        Return source
    End Function

#Region " Orders "
    <Extension()>
    Public Function OrderBy(Of TSource)(source As IEnumerable(Of TSource), sortingObject As SortingSupporter(Of TSource)) As IEnumerable(Of TSource)
        Return SortingSupporter(Of TSource).ApplySort(source, sortingObject)
    End Function
#End Region

#Region " Class method replacements"

    ''' <summary>
    ''' Determines wheter the collection is null or contains no elements. 
    ''' </summary>
    ''' <typeparam name="TSource">The IEnumerable type.</typeparam>
    ''' <param name="source">The IEnumerable to check for emptiness.</param>
    ''' <returns>
    ''' <c>true</c> if the source sequence is Nothing or Empty; otherwise, <c>false</c>.
    ''' </returns>
    <Extension()>
    Public Function IsNullOrEmpty(Of TSource)(ByVal source As IEnumerable(Of TSource)) As Boolean
        If source Is Nothing Then Return True
        ' Any stops at the first element, so a one-shot sequence loses that element.
        Return Not source.Any()
    End Function

    <Extension()>
    Public Function ToCommaSeperatedString(Of TSource)(source As IEnumerable(Of TSource), elementSelector As Func(Of TSource, String)) As String
        ' A Nothing from the selector joins as an empty entry, giving ", ,".
        Return [String].Join(", ", source.Select(elementSelector).ToArray())
    End Function

    <Extension()>
    Public Function ToCommaSeperatedStringAscending(Of TSource)(source As IEnumerable(Of TSource), elementSelector As Func(Of TSource, String)) As String
        ' Sorts the produced strings with the culture-sensitive default comparer, so "10"
        ' comes before "9".
        Return [String].Join(", ", source.Select(elementSelector).OrderBy(Function(s) s).ToArray())
    End Function

    <Extension()>
    Public Function ToCommaSeperatedStringDescending(Of TSource)(source As IEnumerable(Of TSource), elementSelector As Func(Of TSource, String)) As String
        Return [String].Join(", ", source.Select(elementSelector).OrderByDescending(Function(s) s).ToArray())
    End Function

    <Extension()>
    Public Function ToCommaSeperatedStringAscending(Of TSource, TSortKey)(source As IEnumerable(Of TSource), elementSelector As Func(Of TSource, String), sortKeySelector As Func(Of TSource, TSortKey)) As String
        ' Ordering is by the key here, so numeric keys sort numerically while the shown text
        ' is free.
        Return [String].Join(", ", source.OrderBy(Of TSortKey)(sortKeySelector).[Select](elementSelector).ToArray())
    End Function

    <Extension()>
    Public Function ToCommaSeperatedStringDescending(Of TSource, TSortKey)(source As IEnumerable(Of TSource), elementSelector As Func(Of TSource, String), sortKeySelector As Func(Of TSource, TSortKey)) As String
        Return [String].Join(", ", source.OrderByDescending(Of TSortKey)(sortKeySelector).[Select](elementSelector).ToArray())
    End Function

    <Extension()>
    Function ToCsBindingList(Of TSource)(source As IEnumerable(Of TSource)) As CsBindingList(Of TSource)
        Return New CsBindingList(Of TSource)(source)
    End Function

    <Extension()>
    Public Function IsSubsetOf(Of TSource)(source As IEnumerable(Of TSource), superSet As IEnumerable(Of TSource)) As Boolean
        ' An empty source is a subset of anything and duplicates are ignored; superSet is
        ' searched once per source item.
        Return source.All(Function(t) superSet.Contains(t))
    End Function

    ''' <summary>
    ''' Splits up the incoming source list into sublists grouped by the
    ''' hash codes of a number of values produced by the selector function
    ''' </summary>
    ''' <typeparam name="TSource">The type of the underlying object</typeparam>
    ''' <typeparam name="TCompare">The type of the underlying property</typeparam>
    ''' <param name="source">The enumeration of objects to be grouped and compared</param>
    ''' <param name="selectorFunction">The function which retrieves the enumerable of items to compare.</param>
    ''' <returns>An enumeration of sub-enumerables</returns>
    ''' <remarks>
    ''' The return set contains sub-sets of the items contained in the source set,
    ''' grouped according to the set of hashcodes of values in those items. I.E.
    ''' two items are placed in the same group if the source set of numbers
    ''' for each item produces the same set of hash codes.
    ''' </remarks>
    <Extension()>
    Public Function GroupByHash(Of TSource, TCompare)(ByVal source As IEnumerable(Of TSource), ByVal selectorFunction As Func(Of TSource, IEnumerable(Of TCompare))) As IEnumerable(Of IEnumerable(Of TSource))

        ' Create a function to return the aggregated hash of an enumerable of values
        Dim groupHash As Func(Of IEnumerable(Of TCompare), Integer) =
            Function(items)
                ' Empty selections share hash 0 with any selection whose joined string also
                ' hashes to 0.
                If Not items.Any Then Return 0
                ' Hash codes are sorted and joined with commas, so the order of the values does not
                ' matter and integers 1, 23 and 12, 3 give "1,23" and "3,12". A Nothing element
                ' throws here.
                Return (From i In items Select h = i.GetHashCode Order By h Select s = h.ToString).Aggregate(Function(agg, inc) agg + "," + inc).GetHashCode
            End Function

        ' Create a mapping from each calculated hash value to a list of items which generated it
        Dim hashMapping As New Dictionary(Of Integer, List(Of TSource))
        For Each sourceItem In source
            ' Retrieve the enumerable of values from the source value
            Dim itemList = selectorFunction(sourceItem)

            ' Calculate the aggregate hash
            Dim hash As Integer = groupHash(itemList)

            ' Get the mapping list for that hashcode
            Dim mapping As List(Of TSource) = hashMapping.GetOrAdd(hash, Function(key) New List(Of TSource))

            ' Add the item to the mapping list
            mapping.Add(sourceItem)
        Next

        ' Return the enumeration of mapping lists
        Return hashMapping.Select(Function(kvp) kvp.Value)
    End Function
#End Region

    <Extension()>
    Public Function DistinctUnion(Of TSource, TProperty)(source As IEnumerable(Of TSource), secondSet As IEnumerable(Of TSource), selectorFunction As Func(Of TSource, TProperty)) As IEnumerable(Of TSource)
        ' Items of the second set whose selected value matches that of a source item are left out;
        ' Union then drops duplicates by default equality.
        Return source.Union(secondSet.Where(Function(t) Not source.Any(Function(s) Object.Equals(selectorFunction(s), selectorFunction(t)))))
    End Function

    ''' <summary>
    ''' Cast all items in collection to applied type or null.
    ''' </summary>
    ''' <param name="thisIEnumerable"></param>
    ''' <typeparam name="TSource">The type (if any) of the item in the initial enumerable.</typeparam>
    ''' <typeparam name="TTargetType">The type you want the enumerable to be.</typeparam>
    ''' <returns>An IEnumerable&lt;<typeparamref name="TTargetType"/>&gt; containing the collection cast to <typeparamref name="TTargetType"/>.</returns>
    <Extension()>
    Function AsType(Of TSource, TTargetType)(thisIEnumerable As IEnumerable(Of TSource)) As IEnumerable(Of TTargetType)
        ' Elements whose AsType result is Nothing are dropped, so the result can be shorter
        ' than the input.
        Return thisIEnumerable.Select(Function(o) o.AsType(Of TTargetType)).Where(Function(tt) tt IsNot Nothing)
    End Function

    ''' <summary>
    ''' Cast all items in collection to applied type or null.
    ''' </summary>
    ''' <param name="thisIEnumerable"></param>
    ''' <typeparam name="TTargetType">The type you want the enumerable to be.</typeparam>
    ''' <returns>An IEnumerable&lt;<typeparamref name="TTargetType"/>&gt; containing the collection cast to <typeparamref name="TTargetType"/>.</returns>
    <Extension()>
    Function AsType(Of TTargetType)(thisIEnumerable As IEnumerable) As IEnumerable(Of TTargetType)
        ' OfType(Of Object) drops Nothing elements before conversion.
        Return thisIEnumerable.OfType(Of Object).AsType(Of TTargetType)()
    End Function

    <Extension()>
    Public Function ToConcurrentDictionary(Of TSource, TKey)(thisIEnumerable As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey)) As Concurrent.ConcurrentDictionary(Of TKey, TSource)
        Return thisIEnumerable.ToConcurrentDictionary(keySelector, Function(i) i)
    End Function

    ''' <summary>
    ''' Method which casts an enumerable to a concurrent dictionary, using the passed key and property selector functions
    ''' </summary>
    ''' <typeparam name="TSource"></typeparam>
    ''' <typeparam name="TKey"></typeparam>
    ''' <typeparam name="TValue"></typeparam>
    ''' <param name="thisIEnumerable"></param>
    ''' <param name="keySelector"></param>
    ''' <param name="elementSelector"></param>
    ''' <returns>The constructed concurrent dictionary</returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToConcurrentDictionary(Of TSource, TKey, TValue)(ByVal thisIEnumerable As IEnumerable(Of TSource), keySelector As Func(Of TSource, TKey), elementSelector As Func(Of TSource, TValue)) As Concurrent.ConcurrentDictionary(Of TKey, TValue)
        Dim dictionary As New Concurrent.ConcurrentDictionary(Of TKey, TValue)

        ' Add each item in parallel to the dictionary
        Parallel.ForEach(thisIEnumerable, Sub(item)
                                              ' Items arrive from several threads: for duplicate
                                              ' keys one arbitrary item wins and the rest are
                                              ' dropped silently. Both selectors must tolerate
                                              ' concurrent calls, and a Nothing key makes TryAdd
                                              ' throw, surfacing as an AggregateException.
                                              dictionary.TryAdd(keySelector.Invoke(item), elementSelector.Invoke(item))
                                          End Sub)

        Return dictionary
    End Function

    <Extension()>
    Public Function StandardDeviation(ByVal thisEnumerable As IEnumerable(Of Decimal)) As Decimal
        Dim stddev As Decimal
        Dim decimalList As List(Of Decimal) = thisEnumerable.ToList

        ' The standard deviation method will not work for enumerables of less than 2 items.
        ' If it is only one item, the deviation from the average is zero, so we can just return
        ' zero.
        If decimalList.Count = 1 Then
            stddev = 0D
        Else
            ' An empty sequence throws InvalidOperationException from Average.
            Dim xBar As Decimal = decimalList.Average   ' Average
            Dim sumXSquared As Decimal = 0D
            Dim sumX As Decimal = 0D

            ' Working with deviations from the mean keeps the squares small; sumX is then
            ' close to zero.
            For Each x As Decimal In decimalList.Select(Function(v) v - xBar)
                sumXSquared += x * x
                sumX += x
            Next

            ' Standard deviation is the sqare root of variance, which can also be defined
            ' as the average of the sum of the squares less the square of the sum.
            Dim squareOfSum As Decimal = (sumX * sumX) / decimalList.Count
            ' Divides by Count, giving population variance. Example: 2, 4, 4, 4, 5, 5, 7, 9
            ' has mean 5 and squared deviations summing to 32, so variance is 32 / 8 = 4 and
            ' deviation 2.
            Dim sd As Decimal = (sumXSquared - squareOfSum) / decimalList.Count

            ' Math.Sqrt works in Double, so the result has Double precision converted back to
            ' Decimal.
            stddev = Math.Sqrt(sd)
        End If

        Return stddev
    End Function

    <Extension()>
    Public Function Median(ByVal thisEnumerable As IEnumerable(Of Decimal)) As Decimal
        ' Sorts a copy; the source order is untouched.
        Dim decimalList As List(Of Decimal) = (From d In thisEnumerable Order By d).ToList
        ' An empty sequence falls to the even branch and throws ArgumentOutOfRangeException on
        ' index -1.
        If decimalList.Count = 1 Then
            Return decimalList.Single
        ElseIf decimalList.Count Mod 2 = 1 Then
            ' Odd: Middle element.
            Return decimalList(decimalList.Count \ 2)
        Else
            ' Even: Avg of middle two. ie: 2 and 3 - (4/2) = 2 is Int of 2, minus 1, gives list element 1,
            ' then add third. (Array starts with zero, so first item is at index zero, third item is at index 2)
            Dim a As Decimal = decimalList(CInt(decimalList.Count / 2) - 1)
            ' Count / 2 is Double division but exact for even counts. Example: 1, 3, 5, 8
            ' reads indexes 1 and 2, giving (3 + 5) / 2 = 4.
            Dim b As Decimal = decimalList(CInt(decimalList.Count / 2))
            Return (a + b) / 2D
        End If
    End Function

    <Extension()>
    Public Function CancelSaveEntities(Of TEnumerable As IEnumerable(Of BusinessEntityBase))(thisEnumerable As TEnumerable) As TEnumerable
        ' ToList snapshots the items, so an entity call that changes the collection does not
        ' break the loop; the same instance is returned for chaining.
        thisEnumerable.ToList.ForEach(Sub(x) x.CancelSaveEntity())
        Return thisEnumerable
    End Function

    <Extension()>
    Public Function EndLoadEntities(Of TEnumerable As IEnumerable(Of BusinessEntityBase))(thisEnumerable As TEnumerable) As TEnumerable
        ' Same snapshot and return pattern as CancelSaveEntities.
        thisEnumerable.ToList.ForEach(Sub(x) x.EndLoadEntity())
        Return thisEnumerable
    End Function

    <Extension()>
    Public Function EndSaveEntities(Of TEnumerable As IEnumerable(Of BusinessEntityBase))(thisEnumerable As TEnumerable) As TEnumerable
        ' Same snapshot and return pattern as CancelSaveEntities.
        thisEnumerable.ToList.ForEach(Sub(x) x.EndSaveEntity())
        Return thisEnumerable
    End Function


End Module
