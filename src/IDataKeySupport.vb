''' <summary>
''' Compares key-bearing objects by their DataKey values instead of by reference.
''' </summary>
Public Module IDataKeySupport

    ''' <summary>
    ''' The same reference, including both being Nothing, gives True; exactly one Nothing gives
    ''' False.
    ''' </summary>
    Public Function Equivalent(thisDataKeyContainer As IDataKey, otherDataKeyContainer As IDataKey) As Boolean
        If thisDataKeyContainer Is otherDataKeyContainer Then
            Return True
        ElseIf thisDataKeyContainer Is Nothing Or otherDataKeyContainer Is Nothing Then
            Return False
        Else
            Return Object.Equals(thisDataKeyContainer.DataKey, otherDataKeyContainer.DataKey)
        End If
    End Function

    Public Function GetComparerByDataKey() As CustomisableEqualityComparer(Of IDataKey)
        ' The Static comparer is built on the first call and then shared; its functions expect
        ' items that are not Nothing.
        Static Dim comparer As New CustomisableEqualityComparer(Of IDataKey)() With {
            .ValueEqualsFunction = _
                Function(x As IDataKey, y As IDataKey) Object.Equals(x.DataKey, y.DataKey),
            .GetHashCodeFunction = _
                Function(obj As IDataKey) obj.DataKey.GetHashCode()
        }

        Return comparer
    End Function


End Module
