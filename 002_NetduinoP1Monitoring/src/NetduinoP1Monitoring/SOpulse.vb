' Declares the data server choices and a value holder for pulse count, wattage and temperature.
Namespace NetduinoP1Monitoring
Public Enum eDataServer
    Cosm
    PVoutput
    ThingSpeak
    OpenEnergyMonitor
End Enum

Public Structure SOpulseMeter
    Public intPulseCount As Integer
    Public intWattNow As Integer
    Public sglTemperature As Single
End Structure
End Namespace
