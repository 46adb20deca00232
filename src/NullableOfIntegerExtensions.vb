' Parses text into a nullable integer variable passed by reference and reports success the way
' Integer.TryParse does.
Imports System.Runtime.CompilerServices
<HideModuleName()>
Public Module NullableOfIntegerExtensions

    <Extension()>
    Public Function TryParse(ByRef thisNullableInteger As Integer?, valueToParse As String) As Boolean
        Dim outInteger As Integer = 0
        If Integer.TryParse(valueToParse, outInteger) Then
            thisNullableInteger = New Integer?(outInteger)
            Return True
        Else
            ' On failure the variable keeps its previous value rather than being set to Nothing.
            Return False
        End If
    End Function
End Module
