''' <summary>
''' Three exclusive levels numbered 0 to 2, not flags; None, 0, is the default value.
''' </summary>
Public Enum ValidationRequirementEnum
    None = 0
    Mandatory
    Preferred
End Enum
