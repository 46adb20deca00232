Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>Represents a collection of string related methods</summary>
Public Module CsStrings

  ''' <summary>Represents a character collection representing alphanumeric characters.</summary>
  Public Const ALPHA_NUMERIC_CHARACTERS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"

  ''' <summary>Single generator shared by all calls so that calls close together do not repeat.</summary>
  Private ReadOnly s_Random As New Random

  ''' <summary>Gets a random string of the passed length and character set</summary>
  Public Function GetRandomString(length As Integer, Optional allowedChars As String = ALPHA_NUMERIC_CHARACTERS) As String
    '' Error checking 
    If length < 1 Then Throw New ArgumentOutOfRangeException("length", length, "Value must be and Integer greater than 0.")
    ' A whitespace-only character set is rejected as well as an empty or null one.
    If String.IsNullOrWhiteSpace(allowedChars) Then Throw New ArgumentException("Value must contain a string with characters.", "allowedChars")

    '' Generate some Random Characters '' 
    Dim sb As New StringBuilder(length)

    SyncLock s_Random
      For index As Integer = 0 To length - 1

        ' Next(n) returns 0 to n-1, so the index always falls inside allowedChars. With the
        ' default 62 characters, each position is one of 62 picks.
        Dim selectedChar As Integer = s_Random.Next(allowedChars.Length)
        sb.Append(allowedChars.Substring(selectedChar, 1))

      Next
    End SyncLock

    Return sb.ToString

  End Function

End Module
