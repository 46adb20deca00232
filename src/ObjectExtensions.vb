' Small extension helpers that pass an object through unchanged, or cast it and return Nothing
' instead of failing when the type does not match.
Imports System.Runtime.CompilerServices

<HideModuleName()>
Public Module ObjectExtensions

    <DebuggerStepThrough()>
    <Extension()>
    Public Function GetSelf(Of T)(thisObject As T) As T

        Return thisObject

    End Function


    <Extension()>
    Public Function [ToObject](sourceObject As Object) As Object

        Return sourceObject

    End Function


    ''' <summary>
    ''' Use the 'As' and 'Is' syntax to cast to the specified type.
    ''' </summary>
    <Extension()>
    Public Function [AsType](Of TTargetType)(thisObject As Object) As TTargetType

        ' A failed type test returns Nothing, which for a value-type target is its default value:
        ' AsType(Of Integer) on the string "5" gives 0. Only a DynamicEntity whose target type
        ' does not derive from DynamicEntity reaches CTypeDynamic, a late-bound conversion that
        ' can still throw.
        If TypeOf thisObject Is TTargetType Then

            Return DirectCast(thisObject, TTargetType)

        ElseIf TypeOf thisObject Is DynamicEntity Then
            If GetType(DynamicEntity).IsAssignableFrom(GetType(TTargetType)) Then
                If TypeOf thisObject Is TTargetType Then

                    Return DirectCast(thisObject, TTargetType)

                End If
            Else
                Return CTypeDynamic(Of TTargetType)(thisObject)
            End If
        End If


        Return Nothing

    End Function


End Module
