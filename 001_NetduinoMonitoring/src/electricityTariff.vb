''' <summary>
''' Tariffs are numbered from 1, so the default value 0 matches neither tariff.
''' </summary>
Public Enum ElectricityTariff
    Low = 1
    High = 2
End Enum
