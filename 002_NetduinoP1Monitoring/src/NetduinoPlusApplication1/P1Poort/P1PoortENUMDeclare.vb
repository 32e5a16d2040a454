' Declares the shared value types for P1 telegram data: enums naming the decoded P1 fields, the
' target data servers and the electricity rate, plus structures holding pulse counts, one decoded
' telegram and daily totals. Being structures, these types are copied on assignment, so a caller
' edits its own copy.
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware.SerialPort
Namespace NetduinoPlusApplication1.P1Poort

#Region "P1 DataServers Definatin: "

    ''' <summary>
    ''' ENUM that has the Pre-Defined Choice of servers the P1 Data can be posted on.
    ''' </summary>
    ''' <remarks>
    ''' eP1 Count has to be greater than eDataServer Count
    ''' </remarks>
    Public Enum eP1
        ''' <summary>
        ''' Default numbering starts at 0, so ConsumedElectraNight is 0 and LastTimeReceivedTelegram
        ''' is 8, giving nine members against three in eDataServer.
        ''' </summary>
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

    ''' <summary>
    ''' Cosm is 0, PVoutput 1 and ThingSpeak 2.
    ''' </summary>
    Public Enum eDataServer
        Cosm
        PVoutput
        ThingSpeak
    End Enum

#End Region

#Region "P1 Dataframe declerations: "

    ''' <summary>
    ''' NONE is 0, so a new P1DecodedTelegramInStructureVars starts with ElectraRate NONE.
    ''' </summary>
    Public Enum ElectraRate
        NONE
        Night
        Day
    End Enum

    ''' <summary>
    ''' Dim fields in a Structure are Public.
    ''' </summary>
    Public Structure SOpulseMeter
        Dim intPulseCount As Integer
        Dim intWattNow As Integer
    End Structure

    ''' <summary>
    ''' Holds one field for each eP1 member, in the same order.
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
        Public LastTimeReceivedTelegram As DateTime
    End Structure

    ''' <summary>
    ''' On a new value, all three totals start at 0.
    ''' </summary>
    Public Structure P1Historic
        Public ElectraToday As Single
        Public GasToday As Single
        Public SolarToday As Single
    End Structure

#End Region

End Namespace
