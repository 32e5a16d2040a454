''' <summary>
''' Kinds of temperature sensor, numbered from 1, so the default value 0 matches no member.
''' </summary>
Public Enum TemperatureType
    Temp36 = 1
    OneWire = 2
End Enum
