''' <summary>
''' Plain data types with no behaviour: the decoded values of a received telegram, an enum naming
''' each of those values, per-day totals, and the data servers to choose from.
''' </summary>
Public Structure P1DecodedTelegramInStructureVars
    Public ConsumedElectraNight As Single
    Public ConsumedElectraDay As Single
    Public SolarDeliveryNight As Single
    Public SolarDeliveryDay As Single
    Public CurrentSolarDeliver As Single
    Public CurrentConsumingElectra As Single
    Public ElectraRate As ElectraRate
    Public ConsumedGas As Single
    Public LastTimeReceivedTelegram As Date
End Structure
Public Enum ElectraRate
    ''' <summary>
    ''' NONE is 0, so a new structure, whose fields start at zero, shows no rate until one is set.
    ''' </summary>
    NONE = 0
    Night = 1
    Day = 2
End Enum

''' <summary>
''' Members follow the structure's field order, with CurrentElectraRate standing for the ElectraRate
''' field.
''' </summary>
Public Enum eP1
    ConsumedElectraNight
    ConsumedElectraDay
    SolarDeliveredNight
    SolarDeliveredDay
    CurrentSolarDeliver
    CurrentConsumingElectra
    CurrentElectraRate
    ConsumedGas
    LastTimeReceivedTelegram
End Enum

Public Structure P1Historic
    Public ElectraToday As Single
    Public GasToday As Single
    Public SolarToday As Single
End Structure

Public Enum eDataServer
    Cosm = 0
    PVoutput = 1
    ThingSpeak = 2
End Enum
