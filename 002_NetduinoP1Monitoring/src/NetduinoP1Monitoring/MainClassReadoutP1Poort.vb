' Sets the board clock from an internet time server at start-up. It then loads on/off switches and
' intervals from an ini file on the SD card and idles in a loop that sleeps for the configured
' send interval. The module-level switches and intervals start at the constant defaults, and only
' keys found in the file overwrite them. The nested time class tries a list of servers in turn,
' decodes the first reply and shifts it to Dutch local time before the clock is set.
Imports System
Imports System.Threading
Imports System.Net.Sockets
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware
Imports SecretLabs.NETMF.Hardware
Imports SecretLabs.NETMF.Hardware.Netduino
Imports System.Net
Imports System.Text
Imports System.IO

Namespace NetduinoP1Monitoring
Public Module MainClassReadoutP1Poort

    Private Const cnstServerPort = 61234 'Verbinding met jeelabs controller
    Private Const cnstDataServerPort As Integer = 80 'Gebruikelijke poort datacloud

    Private Const cnstWriteToSDcardIntervalInSeconds As Short = 300
    ''' <summary>
    ''' This value is also the lower bound for the SD write interval when that interval is read from
    ''' the ini file.
    ''' </summary>
    Private Const cnstSendToDataServersIntervalInSeconds = 30 'Te vaak versturen kan vloek op zegen uitvallen

    'PVoutput
    Private Const cnstHostPVoutput As String = "pvoutput.org" 
    Private Const cnstApikeyPVoutput As String = "API Here"
    Private Const cnstSIDPVoutput As String = "SID Here"

    'ThingSpeak
    Private Const cnstHostThingSpeak As String = "thingspeak.com"
    Private Const cnstApiKeyThingSpeak As String = "API Here"

    'Cosm
    Private Const cnstHOSTCosm As String = "api.pachube.com"
    Private Const cnstApiKeyCosm As String = "API Here"
    Private Const cnstFeedIdCosm As String = "FEED ID Here"
    'OpenEnergyMon
    Private Const cnstHostOpenEnergyMonitor As String = "emoncms.org"
    Private Const cnstAPIkeyOpenEnergyMonitor As String = "API Here"

    'Fields names for Cosm/OpenEnergyMonitor
    Private Const cnstField1CosmAndOpenEnergy As String = "ElectraConsumedNow"
    Private Const cnstField2CosmAndOpenEnergy As String = "SolarDeliverNow"
    Private Const cnstField3CosmAndOpenEnergy As String = "GasConsumedToday"
    Private Const cnstField4CosmAndOpenEnergy As String = "ElectraConsumedToday"
    Private Const cnstField5CosmAndOpenEnergy As String = "EnergyConsumedHighTariff"
    Private Const cnstField6CosmAndOpenEnergy As String = "EnergyConsumedLowTariff"
    Private Const cnstField7CosmAndOpenEnergy As String = "SolarDeliveryHighTariff"
    Private Const cnstField8CosmAndOpenEnergy As String = "SolarDeliveryLowTariff"
    Private Const cnstField9CosmAndOpenEnergy As String = "GasConsumedTotal"
    Private Const cnstField10CosmAndOpenEnergy As String = "SolarDeliveryToday"
    Private Const cnstField11CosmAndOpenEnergy As String = "SolarPulse_WattNow"
    Private Const cnstField12CosmAndOpenEnergy As String = "SolarPulse_KWH_Today"

    'Aantal decimalen te gebruiken in de datastream - kan voor PVoutput worden aangepast
    Private Const cnstDecimals As String = "F2"    'Formatversion of floating number i.e. float.tostring("F2")

    Private Const cnstWattageTicks As Short = 30 * 60   'Stel T = de gemiddeld aanwezige spanning; w = verbruikt vermogen (W); dan is I=w/T (Ampere) en de weerstand R=V/I (Ohm).
    ''' <summary>
    ''' 1000 / 2000 evaluates to 0.5, that is 1000 Wh spread over 2000 pulses per kWh.
    ''' </summary>
    Private Const cnstPulsesToWatt As Single = 1000 / 2000    '2000 pulsen per kwh 1 puls=0,5 watt 

    Private Const cnstIniFileName = "\sd\NetduinoP1.ini"

    Public sbTelegram As New StringBuilder

    ''' <summary>
    ''' Each member indexes the matching string in mv, so the order here and in mv must stay the
    ''' same when a setting is added.
    ''' </summary>
    Public Enum eMV 'My Variable MV end root netduinoV1.ini FileName
        Cosm
        ThingSpeak
        PVoutput
        OpenEnergyMonitor
        WriteToSDcard
        WriteToSDcardIntervalInSeconds
        SendToDataServersIntervalInSeconds
    End Enum
    Private OnboardLed As New OutputPort(Pins.ONBOARD_LED, False)

    'Variables to store opgehaald uit configfile cnstIniFileName
    Public mv() As String = {"Cosm", "ThingSpeak", "PVoutput", "OpenEnergyMonitor", "WriteToSDcard", "WriteToSDcardIntervalInSeconds", "SendToDataServersIntervalInSeconds"}
    Public mCosm As Boolean = True
    Public mThingSpeak As Boolean = True
    Public mPVoutput As Boolean = True
    Public mOpenEnergyMonitor As Boolean = True
    Public mWriteToSDcard As Boolean = True
    Public mWriteToSDcardIntervalInSeconds As Integer = cnstWriteToSDcardIntervalInSeconds
    Public mSendToDataServersIntervalInSeconds As Integer = cnstSendToDataServersIntervalInSeconds

    Public P1Historic As P1Historic
    Public p1Now As P1DecodedTelegramFields
    Public soPulseMeter As SOpulseMeter
    Sub Main()

        Thread.Sleep(4000)
        ' The clock is set before the SD write deadline is computed, so that deadline counts from
        ' network time rather than from the board's reset time.
        Utility.SetLocalTime(SetNetduinoTime.NTPTimeInArray())

        ' This is computed before readNetduinoConfig runs, so it uses the default 300-second
        ' interval and not a value from the ini file.
        Dim dtNextWriteToSDcard As DateTime = DateTime.Now.AddSeconds(mWriteToSDcardIntervalInSeconds)

        Try
        Catch ex As Exception
        End Try

        readNetduinoConfig()

        Do
            ' The interval is in seconds, so it is multiplied to milliseconds; after a config read
            ' it is at least 15, that is 15000 ms.
            Thread.Sleep(mSendToDataServersIntervalInSeconds * 1000)
        Loop
    End Sub

    ''' <summary>
    ''' Reads "key := value" lines until ReadLine returns Nothing and skips lines without ":=" or
    ''' with unknown keys. It returns True when the whole file was read, and False when the file is
    ''' missing or a line throws.
    ''' </summary>
    Private Function readNetduinoConfig() As Boolean

        Try
            If File.Exists(cnstIniFileName) Then
                Using objIniFile As New StreamReader(cnstIniFileName)
                    Dim sLine As String = ""
                    Dim blnExtractedValue As Boolean

                    Do
                        sLine = objIniFile.ReadLine()

                        If Not sLine Is Nothing Then
                            If sLine.IndexOf(":=") <> -1 Then
                                Dim strTemp As String = sLine.Substring(sLine.IndexOf(":=") + 2).ToLower.Trim
                                ' Only "yes" or "true", in any case, give True; every other value,
                                ' including an empty one, switches the setting off.
                                blnExtractedValue = strTemp = "yes" Or strTemp = "true"
                                Select Case sLine.Substring(0, sLine.IndexOf(":=")).ToLower.Trim
                                    Case mv(eMV.Cosm).ToLower
                                        mCosm = blnExtractedValue
                                    Case mv(eMV.ThingSpeak).ToLower
                                        mThingSpeak = blnExtractedValue
                                    Case mv(eMV.PVoutput).ToLower
                                        mPVoutput = blnExtractedValue
                                    Case mv(eMV.OpenEnergyMonitor).ToLower
                                        mOpenEnergyMonitor = blnExtractedValue
                                    Case mv(eMV.WriteToSDcard).ToLower
                                        mWriteToSDcard = blnExtractedValue
                                    Case mv(eMV.WriteToSDcardIntervalInSeconds).ToLower
                                        ' Clamped to at least 30 seconds, so
                                        ' "WriteToSDcardIntervalInSeconds := 10" yields 30.
                                        mWriteToSDcardIntervalInSeconds = Math.Max(CInt(strTemp), cnstSendToDataServersIntervalInSeconds)
                                    Case mv(eMV.SendToDataServersIntervalInSeconds).ToLower
                                        mSendToDataServersIntervalInSeconds = Math.Max(CInt(strTemp), 15)
                                End Select
                            End If
                        End If
                    Loop Until sLine Is Nothing
                End Using
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' A non-numeric interval makes CInt throw and ends reading here, but settings taken
            ' from earlier lines are kept.
            Return False
        End Try
    End Function

    Public Class SetNetduinoTime
        ''' <summary>
        ''' Tries the five entries in order and returns the first time that decodes without an
        ''' exception. The list repeats two servers, so each of them gets a second try.
        ''' </summary>
        Public Shared Function NTPTimeInArray() As DateTime
            Dim objNTPTime As DateTime
            Dim strNTPserver() As String = {"nist1-ny.ustiming.org", "nist.time.nosc.us", "time-a.nist.gov", _
                "nist1-ny.ustiming.org", "nist.time.nosc.us"}

            For intCounter = 0 To 4
                Try
                    objNTPTime = NTPTime(strNTPserver(intCounter))
                Catch ex As Exception
                    ' A failed lookup, send, timeout or receive moves on to the next server.
                    Continue For
                End Try
                Return objNTPTime
            Next

            'Time is wrong, but clock is operating and date is set
            Return (New DateTime(1985, 5, 12, 9, 1, 10))

        End Function
        ''' <summary>
        ''' Sends one 48-byte NTP request over UDP port 123 to the first resolved address and
        ''' converts the transmit timestamp in the reply to local time. Any network error is
        ''' rethrown to the caller.
        ''' </summary>
        Private Shared Function NTPTime(ByVal TimeServer As String) As DateTime
            Dim ipep As New IPEndPoint(System.Net.Dns.GetHostEntry(TimeServer).AddressList(0), 123)
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim TimePacketData(47) As Byte

            ' Set protocol version
            Array.Clear(TimePacketData, 0, 48)
            ' By the NTP header layout this requests client mode with version 3 and leaves every
            ' other field zero.
            TimePacketData(0) = &H1B

            ' Initialize values needed to start
            s.SendTimeout = 5000
            ' With both timeouts set, a silent server raises an exception after five seconds
            ' instead of blocking start-up.
            s.ReceiveTimeout = 5000
            Try
                s.SendTo(TimePacketData, ipep)
                s.Receive(TimePacketData)
            Catch ex As Exception
                ' The socket is closed before rethrowing, so each failed attempt releases its
                ' socket before the next server is tried.
                s.Close()
                Throw
            End Try

            ' Offset where the time is located
            Dim iOffset As Byte = 40

            ' Initialize values needed to force 64 bit math
            Dim milliseconds As Long = 0
            Dim li As Long = 0

            For i = 0 To 3
                li = (li << 8) Or TimePacketData(iOffset + i)
            Next

            ' Bytes 44 to 47 hold the fraction of a second in units of 1/2^32. For example, a
            ' fraction of &H80000000 adds 500 ms to the seconds count in li.
            For i = 4 To 7
                milliseconds = (milliseconds << 8) Or TimePacketData(iOffset + i)
            Next

            ' Convert timestamp to DateTime
            milliseconds = (li * 1000) + ((milliseconds * 1000) / &H100000000)
            s.Close()

            ' The milliseconds are counted from 1900-01-01 UTC, the NTP epoch, and become ticks so
            ' they can be added to that date.
            Dim dateTimeSpan As System.TimeSpan = TimeSpan.FromTicks(milliseconds * TimeSpan.TicksPerMillisecond)
            Dim dtDateTime As New DateTime(1900, 1, 1)

            'DateTime is Zulu Time
            dtDateTime += dateTimeSpan

            'Convert to local time (CEST or CET) & DST in The Netherlands
            If dtDateTime.Month < 3 OrElse dtDateTime.Month > 10 Then
                ' Winter months get UTC+1 and April to September get UTC+2; only March and October
                ' need the last-Sunday check.
                Return dtDateTime.AddHours(1)
            ElseIf dtDateTime.Month > 3 AndAlso dtDateTime.Month < 10 Then
                Return dtDateTime.AddHours(2)
            ElseIf dtDateTime.Month = 3 Then
                ' The last Sunday falls on day 25 to 31. Day minus DayOfWeek (Sunday = 0) below 25
                ' means that Sunday is still ahead; a Wednesday 28 March gives 25, so summer time
                ' already holds.
                If (dtDateTime.Day - dtDateTime.DayOfWeek) < 25 Then
                    Return dtDateTime.AddHours(1)
                ElseIf dtDateTime.DayOfWeek = DayOfWeek.Sunday AndAlso dtDateTime.Hour < 1 Then
                    Return dtDateTime.AddHours(1)
                Else
                    Return dtDateTime.AddHours(2)
                End If
            Else
                ' The same last-Sunday test as for March, with the offsets reversed for the return
                ' to winter time.
                If (dtDateTime.Day - dtDateTime.DayOfWeek) < 25 Then
                    Return dtDateTime.AddHours(2)
                ElseIf dtDateTime.DayOfWeek = DayOfWeek.Sunday AndAlso dtDateTime.Hour < 1 Then
                    Return dtDateTime.AddHours(2)
                Else
                    Return dtDateTime.AddHours(1)
                End If
            End If
        End Function
    End Class
End Module
End Namespace
