''' <summary>
''' Flags enumeration giving each application its own bit, so values combine with Or; None is 0.
''' </summary>
<Flags()>
Public Enum GatewayApplicationEnum
    None = 0
    Databuild = 2 ^ 0
    BusinessCraft = 2 ^ 1
    SapEcmRawson = 2 ^ 2
    ClientPortal = 2 ^ 3
    HalcyonMaximizer = 2 ^ 4
    TribecaInfinity = 2 ^ 5
    AchieveZoho = 2 ^ 6
    Homecorp = 2 ^ 7
    SapEcmZaldatec = 2 ^ 8
End Enum
