''' <summary>
''' Values decoded from one P1 telegram: per-tariff meter totals, current consumption and solar
''' delivery, the active tariff, the gas total and the time the telegram was received.
''' </summary>
Public Structure strcP1DecodedTelegramFields
    Public ConsumedElectricityLowTariff As Single
    Public ConsumedElectricityHighTariff As Single
    Public SolarDeliveryLowTariff As Single
    Public SolarDeliveryHighTariff As Single
    Public CurrentSolarDelivery As Single
    Public CurrentPowerConsumption As Single
    Public CurrentElectricityTariff As ElectricityTariff
    Public ConsumedGas As Single
    Public LastTimeReceivedTelegram As DateTime
End Structure
