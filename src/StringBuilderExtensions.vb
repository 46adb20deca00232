Imports System.Runtime.CompilerServices
Imports System.Text

<HideModuleName()>
Public Module StringBuilderExtensions

    <Extension()>
    Public Function ReplaceFirst(thisStringBuilder As StringBuilder, searchString As String, replaceString As String, count As Integer) As StringBuilder
        ' Runs count passes, each replacing the earliest remaining match. A replacement that
        ' contains searchString can be matched again.
        For counter As Integer = 1 To count
            ' Each pass rescans the whole current text. An empty searchString yields index 0,
            ' after which Replace throws.
            Dim index As Integer = thisStringBuilder.ToString.IndexOf(searchString)
            If (index <> -1) Then
                ' Limiting Replace to this index and length changes only this one match, e.g.
                ' "aXaX" with X→Y and count 1 gives "aYaX".
                thisStringBuilder.Replace(searchString, replaceString, index, searchString.Length)
            End If
        Next
        ' The same instance is returned for chaining. A count of zero or less leaves the text
        ' unchanged.
        Return thisStringBuilder
    End Function

    <Extension>
    Public Function AppendFormatLine(thisStringBuilder As StringBuilder, format As String, ParamArray args() As Object) As StringBuilder

        ' AppendLine without an argument adds only Environment.NewLine after the formatted text.
        Return thisStringBuilder.AppendFormat(format, args).AppendLine

    End Function

End Module
