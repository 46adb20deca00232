' Formats an integer as an English ordinal such as 1st, 22nd or 113th.
Imports System.Runtime.CompilerServices
<HideModuleName()>
Public Module IntegerExtensions

    <Extension()>
    Public Function ToStringWithSuffix(sourceInteger As Integer) As String
        Dim suffix As String = String.Empty

        Select Case sourceInteger Mod 10
            Case 0, 4 To 9
                suffix = "th"
            Case 1
                ' Numbers ending in 11, 12 or 13 take "th" despite their last digit: 111 Mod 100 =
                ' 11 gives "111th", while 121 gives "121st".
                suffix = If(sourceInteger Mod 100 = 11, "th", "st")
            Case 2
                suffix = If(sourceInteger Mod 100 = 12, "th", "nd")
            Case 3
                suffix = If(sourceInteger Mod 100 = 13, "th", "rd")
        End Select

        ' Negative numbers get no suffix, so -3 gives "-3".
        Return sourceInteger.ToString & If(sourceInteger >= 0, suffix, String.Empty)
    End Function

End Module
