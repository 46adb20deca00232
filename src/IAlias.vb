''' <summary>
''' Supplies a short alias for an item, as the example below shows.
''' </summary>
Public Interface IAlias
    '''<summary>
    ''' Gets this dataWarningResponse's alias. Ex. Loan Commitment Denied would have alias of LCD
    ''' </summary>
    Function GetAlias() As String
End Interface
