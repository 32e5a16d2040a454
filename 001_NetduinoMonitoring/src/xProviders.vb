''' <summary>
''' Holds one Properties settings block for each data destination, including the SD card.
''' </summary>
Public Structure xProviders
    Public Cosm As Properties
    Public PVOutput As Properties
    Public OpenEnergieMontor As Properties
    Public ThingSpeak As Properties
    Public sdCard As Properties
End Structure
