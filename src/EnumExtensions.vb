Imports System.ComponentModel
Imports System.Runtime.CompilerServices
<HideModuleName()>
Public Module EnumExtensions

    <Extension()>
    Public Function GetDescriptionOrDefault(thisEnum As [Enum]) As String
        Dim description As String = thisEnum.GetDescription
        If Not String.IsNullOrWhiteSpace(description) Then
            Return description
        End If

        ' Used when there is no Description or it is blank.
        Return thisEnum.ToString.ToSpaceSeperatedPascalCaseString
    End Function

    ''' <summary>
    ''' Extends functionality to the Enum type, to allow for Description tags on enum values.
    ''' </summary>
    ''' <param name="thisEnum">This extension method should be called like this: [Enum].GetDescription</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function GetDescription(ByVal thisEnum As [Enum]) As String
        ' A combined flags value or an undefined number has no matching field, so GetField
        ' returns Nothing and there is no description.
        Dim field = thisEnum.GetType().GetField(thisEnum.ToString())
        If field Is Nothing Then
            Return Nothing
        End If
        Dim attributes = _
                TryCast(Attribute.GetCustomAttribute(field, _
                   GetType(DescriptionAttribute)), DescriptionAttribute)

        Return If(attributes Is Nothing, Nothing, attributes.Description)
    End Function

    <Extension()>
    Public Function Contains(thisEnum As GatewayApplicationEnum, containsEnum As GatewayApplicationEnum) As Boolean
        ' HasFlag is true when every bit of containsEnum is set, so a zero value always counts
        ' as contained.
        Return thisEnum.HasFlag(containsEnum)
    End Function

    <Extension()>
    Public Function Add(ByRef thisEnum As GatewayApplicationEnum, addEnum As GatewayApplicationEnum) As GatewayApplicationEnum
        ' Updates the caller's variable and also returns the new value for chaining.
        thisEnum = thisEnum Or addEnum

        Return thisEnum
    End Function

    <Extension()>
    Public Function Remove(ByRef thisEnum As GatewayApplicationEnum, removeEnum As GatewayApplicationEnum) As GatewayApplicationEnum
        ' Clears only the bits of removeEnum; removing an unset flag changes nothing.
        thisEnum = thisEnum And (Not removeEnum)

        Return thisEnum
    End Function


End Module
