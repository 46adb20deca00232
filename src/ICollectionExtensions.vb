Imports System.Runtime.CompilerServices
''' <summary>
''' IsNullOrEmpty here reads Count and never enumerates; for collections VB picks this overload
''' over the IEnumerable one as more specific.
''' </summary>
<HideModuleName()>
Public Module ICollectionExtensions

    ''' <summary>
    ''' Determines if the collection is null or has too few elements.
    ''' </summary>
    ''' <typeparam name="TSource">The collection type.</typeparam>
    ''' <param name="source">The collection to check for emptiness.</param>
    ''' <returns><c>true</c> if the source sequence is Nothing or Empty; otherwise, <c>false</c>.</returns>
    <Extension()> _
    Public Function IsNullOrEmpty(Of TSource)(ByVal source As ICollection(Of TSource)) As Boolean
        ' If the collection is not null, use the Count property to determine if it has enough elements to be considered non-empty.
        Return If(source Is Nothing, True, source.Count < 1)
    End Function

End Module
