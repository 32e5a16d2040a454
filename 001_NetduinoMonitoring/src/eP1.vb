''' <summary>
''' Index positions of the decoded P1 telegram values, from the tariff meter totals through gas to
''' the last telegram time.
''' </summary>
Public Enum eP1
    ConsumedElectricityLowTariff = 0
    ConsumedElectricityHighTariff = 1
    SolarDeliveryLowTariff = 2
    SolarDeliveryHighTariff = 3
    CurrentElectricityTariff = 4
    CurrentPowerConsumption = 5
    CurrentSolarDelivery = 6
    ConsumedGas = 7
    LastTimeReceivedTelegram = 8
End Enum
