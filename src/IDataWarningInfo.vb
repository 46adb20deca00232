''' <summary>
''' Returns warnings as strings, either for a single property or for the object as a whole.
''' </summary>
Public Interface IDataWarningInfo
    '''<summary>
    ''' Get DataWarningResponse for this specific property name.  If overall ShouldAvoidValidation then this will return Nothing. Ex. AVERAGES_ROUNDABLE= DataWarningResponseEnum.LCD
    ''' </summary>
    Function GetWarning(ByVal propertyName As String) As String

    '''<summary>
    ''' Get DataWarningResponse for the object as a whole. If overall ShouldAvoidValidation then this will return Nothing. Ex. Agent combo inside of the Registration page.
    ''' </summary>
    Function GetWarning() As String
End Interface
