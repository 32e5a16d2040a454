''' <summary>
''' Bundles the settings for every data destination with the network interface settings.
''' </summary>
Public Structure CommonVars
    Public DataStorage As xProviders
    Public NetworkInterface As NetworkInterfaceProperties
End Structure
