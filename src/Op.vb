''' <summary>
''' Two-member enumeration whose members E and NE take default values 0 and 1.
''' </summary>
Public Enum Op
    E
    NE
End Enum
