''' <summary>
''' As a structure, assigning it copies every field, so changing a copy leaves the original
''' reading unchanged.
''' </summary>
Public Structure P1DecodedTelegramFields
    ''' <summary>
    ''' Consumed electricity (low tariff)
    ''' </summary>
    ''' <remarks>Obis 1.8.1</remarks>
    Public ConsumedElectricityLowTariff As Single

    ''' <summary>
    ''' Consumed electricity (high tariff)
    ''' </summary>
    ''' <remarks>Obis 1.8.2</remarks>
    Public ConsumedElectricityHighTariff As Single

    ''' <summary>
    ''' Solar delivery (low tariff)
    ''' </summary>
    ''' <remarks>Obis 2.8.1</remarks>
    Public SolarDeliveryLowTariff As Single

    ''' <summary>
    ''' Solar delivery (high tariff)
    ''' </summary>
    ''' <remarks>Obis 2.8.2</remarks>
    Public SolarDeliveryHighTariff As Single

    ''' <summary>
    ''' Current solar delivery
    ''' </summary>
    ''' <remarks>Obis 2.7.0</remarks>
    Public CurrentSolarDelivery As Single

    ''' <summary>
    ''' Current power consumption
    ''' </summary>
    ''' <remarks>Obis 1.7.0</remarks>
    Public CurrentPowerConsumption As Single

    ''' <summary>
    ''' Currently active electricity tariff
    ''' </summary>
    ''' <remarks>Obis 0.96.14</remarks>
    Public CurrentElectricityTariff As ElectricityTariff

    ''' <summary>
    ''' Current Gas consumption
    ''' </summary>
    ''' <remarks>Obis 0.0.0</remarks>
    Public ConsumedGas As Single

    ''' <summary>
    ''' Last time telegram was received
    ''' </summary>
    ''' <remarks>Obis 0.0.1</remarks>
    Public LastTimeReceivedTelegram As DateTime
End Structure

Public Structure SOpulseMeter
    Public intPulseCount As Int32
    Public intWattNow As Int32
    Public sglTemperature As Single
End Structure

Public Structure P1Historic
    Public ElectraToday As Single
    Public GasToday As Single
    Public SolarToday As Single
End Structure

''' <summary>
''' Numbering starts at 1, so the zero value a new P1DecodedTelegramFields holds in
''' CurrentElectricityTariff matches neither Low nor High.
''' </summary>
Public Enum ElectricityTariff
    Low = 1
    High = 2
End Enum

''' <summary>
''' Legacy - not relevant anymore
''' </summary>
Public Enum eP1
    ''' <summary>
    ''' Members take 0 to 8 in declaration order, which differs from the field order of
    ''' P1DecodedTelegramFields; reordering them changes their values.
    ''' </summary>
    ConsumedElectricityLowTariff
    ConsumedElectricityHighTariff
    SolarDeliveryLowTariff
    SolarDeliveryHighTariff
    CurrentElectricityTariff
    CurrentPowerConsumption
    CurrentSolarDelivery
    ConsumedGas
    LastTimeReceivedTelegram
End Enum

''' <summary>
''' Members take 0 to 3 in declaration order, so reordering changes their values.
''' </summary>
Public Enum eDataServer
    Cosm
    PVoutput
    ThingSpeak
    OpenEnergyMonitor
End Enum
