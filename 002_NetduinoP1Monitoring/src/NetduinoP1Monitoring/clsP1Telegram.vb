' Declares the fields of a meter telegram: an enum naming each reading, and a tariff enum in which
' NONE precedes Low and High. It also declares a structure holding the decoded values, with
' current power and solar delivery in watts plus the local receive time, and a structure for
' today's electricity, gas and solar totals.
Namespace NetduinoP1Monitoring
Public Enum eP1
    ConsumedElectricityLowTariff
    ConsumedElectricityHighTariff
    SolarDeliveryLowTariff
    SolarDeliveryHighTariff
    CurrentElectricityTariff
    CurrentPowerConsumption
    CurrentSolarDelivery
    ConsumedGas      'hier 0 als teller niet bewaakt wordt
    LastTimeReceivedTelegram
End Enum

Public Enum ElectricityTariff
    NONE
    Low
    High
End Enum

Public Structure P1DecodedTelegramFields
    Public ConsumedElectricityLowTariff As Single
    Public ConsumedElectricityHighTariff As Single
    Public SolarDeliveryLowTariff As Single
    Public SolarDeliveryHighTariff As Single
    Public CurrentSolarDelivery As Single         'W
    Public CurrentPowerConsumption As Single       'W verbruik electra momenteel
    Public CurrentElectricityTariff As ElectricityTariff
    Public ConsumedGas As Single
    Public LastTimeReceivedTelegram As DateTime 'Netduino
End Structure

Public Structure P1Historic
    Public ElectraToday As Single
    Public GasToday As Single
    Public SolarToday As Single
End Structure
End Namespace
