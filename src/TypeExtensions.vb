' Type helpers that look through Nullable(Of T): IsNumber accepts only Int32, Double, Decimal and
' Int64 or their nullable forms, so Integer? counts but Single and Short do not.
Imports System.Runtime.CompilerServices

<HideModuleName()>
Public Module TypeExtensions

    <Extension()>
    Public Function IsNumber(thisType As Type) As Boolean

        Dim nonNullableType As Type = If(Nullable.GetUnderlyingType(thisType), thisType)

        Return {GetType(Int32), _
                GetType(Double), _
                GetType(Decimal), _
                GetType(Int64)}.Contains(nonNullableType)

    End Function


    <Extension()>
    Public Function GetNonNullableType(thisType As Type) As Type

        ' A Nothing type returns Nothing here, whereas IsNumber passes it on to
        ' Nullable.GetUnderlyingType.
        If (thisType Is Nothing) Then Return Nothing

        Return If(Nullable.GetUnderlyingType(thisType), thisType)

    End Function


End Module
