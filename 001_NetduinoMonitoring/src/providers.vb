''' <summary>
''' Data destinations; the members take the default values 0 to 4 in the order listed.
''' </summary>
Public Enum Providers
    Cosm
    PVOutput
    ThingSpeak
    OpenEnergyMonitor
    sdCard
End Enum
