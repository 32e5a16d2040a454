Imports System
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware
Imports Microsoft.SPOT.Net.NetworkInformation
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Counts pulses from a pulse meter on pin D13, appends periodic readings to daily log files on the
''' SD card, sends readings to remote data servers on their own schedules, and answers web commands
''' on a password-gated port. Main fills the per-server schedule table arDataServers, hooks the
''' pulse interrupt, sets the clock from a time server, starts ReadSerialPoortP1 and the WebServer
''' thread, and loads the INI file. It then loops forever, sleeping until the next SD write or
''' server due time. ValidDataServer, CalcSleepTime and EnsembleDataAndSendToDataServers all read
''' and update arDataServers, while readNetduinoConfig and the web config command change it through
''' SetDataServersValues. The readings in p1Now and the PulseCounter totals in soPulseMeter feed the
''' log, the uploads and the web pages.
''' </summary>
Public Module MainClassReadoutP1Poort
    ''' <summary>
    ''' Constructing the server only creates its listener thread; nothing listens until Main calls
    ''' Server.Start.
    ''' </summary>
    Public Server As New WebServer()
    Public ReadSerialPoortP1 As New ReadSerialP1poort()
    Public sbTelegram As New System.Text.StringBuilder
    Public P1Historic As P1Historic
    Public p1Now As P1DecodedTelegramFields
    ''' <summary>
    ''' TCP port on which WebServer accepts browser commands; ListIP prints it next to each local
    ''' address.
    ''' </summary>
    Private Const cnstServerPort As Integer = 61234
    ''' <summary>
    ''' Remote port used for every outgoing data-server connection, so all uploads are plain HTTP
    ''' requests.
    ''' </summary>
    Private Const cnstDataServerPort As Integer = 80

    Private Const cnstPasswordForWebServer As String = "your_password_here"

    Private Const cnstNOdataserversIntervalInSeconds As Integer = 60

    ''' <summary>
    ''' Default seconds between SD log lines; readNetduinoConfig or the config command can replace
    ''' it through mWriteToSDcardIntervalInSeconds.
    ''' </summary>
    Private Const cnstWriteToSDcardIntervalInSeconds As Short = 300

    Private Const cnstHostPVoutput As String = "pvoutput.org"
    Private Const cnstApikeyPVoutput As String = "YOUR_PVOUTPUT_API_KEY"
    Private Const cnstSIDPVoutput As String = "YOUR_PVOUTPUT_SID"
    ''' <summary>
    ''' Default upload intervals in seconds; Main copies them into arDataServers, and the INI file
    ''' or web config can later override them.
    ''' </summary>
    Private Const cnstSendToPVoutputIntervalInSeconds As Integer = 120

    Private Const cnstHostThingSpeak As String = "thingspeak.com"
    Private Const cnstApiKeyThingSpeak As String = "YOUR_THINGSPEAK_API_KEY"
    Private Const cnstSendToThingSpeakIntervalInSeconds As Integer = 60

    Private Const cnstHOSTCosm As String = "api.pachube.com"
    Private Const cnstApiKeyCosm As String = "YOUR_COSM_API_KEY"
    Private Const cnstFeedIdCosm As String = "YOUR_COSM_FEED_ID"
    Private Const cnstSendToCosmIntervalInSeconds As Integer = 60

    Private Const cnstHostOpenEnergyMonitor As String = "emoncms.org"
    Private Const cnstAPIkeyOpenEnergyMonitor As String = "YOUR_EMONCMS_API_KEY"
    Private Const cnstSendToOpenEnergyIntervalInSeconds As Integer = 30


    Private Const cnstField1CosmAndOpenEnergy As String = "ElectraVerbruikNu"
    Private Const cnstField2CosmAndOpenEnergy As String = "ZonLeveringNu"
    Private Const cnstField3CosmAndOpenEnergy As String = "GasVerbruikVandaag"

    Private Const cnstField4CosmAndOpenEnergy As String = "ElectraverbruikVandaag"
    Private Const cnstField5CosmAndOpenEnergy As String = "EnergieVerbruikHoog"
    Private Const cnstField6CosmAndOpenEnergy As String = "EnergieVerbruikLaag"
    Private Const cnstField7CosmAndOpenEnergy As String = "ZonLeveringHoog"
    Private Const cnstField8CosmAndOpenEnergy As String = "ZonLeveringLaag"
    Private Const cnstField9CosmAndOpenEnergy As String = "GasVerbruikTotaal"
    Private Const cnstField10CosmAndOpenEnergy As String = "ZonLeveringVandaag"
    Private Const cnstField11CosmAndOpenEnergy As String = "ZonPulseMtrWattNu"
    Private Const cnstField12CosmAndOpenEnergy As String = "ZonPulseMtrKWHvandaag"

    ''' <summary>
    ''' Format string giving two decimals for every value written to the log and the web pages.
    ''' </summary>
    Private Const cnstDecimals As String = "F2"

    ''' <summary>
    ''' 1800 divided by the seconds between two pulses gives the current wattage, so a pulse every
    ''' 3.6 s means 500 W.
    ''' </summary>
    Private Const cnstWattageTicks As Short = 1800
    ''' <summary>
    ''' Energy counted per pulse in watt-hours; 1000 pulses become 500, and the web page multiplies
    ''' again by 0.001 to show 0.50 kWh.
    ''' </summary>
    Private Const cnstPulsesToWatt As Single = 0.5


    Public Enum Leds
        MoreSolarDeliveryThenConsumingElectraNow = 0
        MoreEnergyConsumingThenSolarDeliveryNow = 1
        reservedForSerialIn = 2
        reservedForSerialOut = 3
        disp250 = 4
        disp500 = 5
        disp750 = 6
        disp1000 = 7
        disp1250 = 8
        disp1500 = 9
        disp1750 = 10
        PulseDetected = 11
        WriteToDataServers = 12
    End Enum

    ''' <summary>
    ''' With a level-high interrupt, no pull resistor and no glitch filter, each interrupt must be
    ''' cleared with ClearInterrupt before the pin can fire again.
    ''' </summary>
    Public Pin_D13 As New InterruptPort(Pins.GPIO_PIN_D13, False, Port.ResistorMode.Disabled, Microsoft.SPOT.Hardware.Port.InterruptMode.InterruptEdgeLevelHigh) 'Digital pin D13
    Public soPulseMeter As SOpulseMeter

    Private OnboardLed As New OutputPort(Pins.ONBOARD_LED, False) 'Onboard LED


    ''' <summary>
    ''' Each eMV value indexes mv. Entries come in flag/interval pairs in server order, so mv(i * 2)
    ''' and mv(i * 2 + 1) are the keys for arDataServers(i).
    ''' </summary>
    Public Enum eMV
        Cosm
        CosmInterval
        PVoutput
        PVoutputInterval
        ThingSpeak
        ThingSpeakInterval
        OpenEnergyMonitor
        OpenEnergyMonitorInterval
        WriteToSDcard
        WriteToSDcardIntervalInSeconds
    End Enum
    ''' <summary>
    ''' Key names used both in the INI file and in web config commands; matching always compares
    ''' lowercase text.
    ''' </summary>
    Public mv() As String = {"Cosm", "CosmIntervalInSeconds", "PVoutput", "PVoutputIntervalInSeconds", "ThingSpeak", "ThingSpeakIntervalInSeconds", _
                             "OpenEnergyMonitor", "OpenEnergyMonitorIntervalInSeconds", "WriteToSDcard", "WriteToSDcardIntervalInSeconds"}

    ''' <summary>
    ''' When False, WriteToSDcard returns at once; Main still wakes on the SD interval.
    ''' </summary>
    Public mWriteToSDcard As Boolean = True
    Public mWriteToSDcardIntervalInSeconds As Integer = cnstWriteToSDcardIntervalInSeconds

    ''' <summary>
    ''' TimeInterval is in seconds, while NextTimeToSend is an absolute DateTime tick count (100 ns
    ''' units), so an interval is multiplied by TicksPerSecond before it is added.
    ''' </summary>
    Public Structure Options
        Dim TimeInterval As Integer
        Dim NextTimeToSend As Long
        Dim SendToServer As Boolean
    End Structure

    ''' <summary>
    ''' Upper bound 3 gives four entries, indexed by eDataServer. The code relies on Cosm, PVoutput,
    ''' ThingSpeak and OpenEnergyMonitor being 0 to 3 in that order.
    ''' </summary>
    Public arDataServers(3) As Options   'An array of structures with values for each dataserver



    ''' <summary>
    ''' Read at startup and after each config command, and rewritten in full by the config command.
    ''' </summary>
    Private Const cnstIniFileName As String = "\sd\NetduinoP1.ini"

    ''' <summary>
    ''' Startup order matters: schedules are built first, the INI file then overrides the defaults,
    ''' and only after that does the endless send/log loop begin.
    ''' </summary>
    Public Sub Main()

        For i As eDataServer = eDataServer.Cosm To eDataServer.OpenEnergyMonitor
            ' Stamping the current time makes every server due on the first pass of the loop.
            arDataServers(i).NextTimeToSend = DateTime.Now.Ticks
            arDataServers(i).SendToServer = True
            ' Choose picks the i-th default, so the array order has to match the eDataServer
            ' order; i = 2 yields the ThingSpeak interval.
            arDataServers(i).TimeInterval = Choose(New Integer() {cnstSendToCosmIntervalInSeconds, cnstSendToPVoutputIntervalInSeconds, cnstSendToThingSpeakIntervalInSeconds, cnstSendToOpenEnergyIntervalInSeconds}, i)
            Debug.Print(arDataServers(i).TimeInterval.ToString)
        Next

        ' Declare an PortInterruptEventHandler this gets executed on the interrupt
        AddHandler Pin_D13.OnInterrupt, AddressOf PulseCounter    'splits up - executes the specified function when an interrupt occurs
        'InterruptPort.EnableFilter, EnableFilter is set to false
        Pin_D13.EnableInterrupt()

        ' The pause lets any interrupt latched while enabling settle; clearing it afterwards keeps
        ' a stale level from counting as a pulse.
        Thread.Sleep(100) 'give some time to let clear interrupt work
        Pin_D13.ClearInterrupt()

        Thread.Sleep(4000)  'Give some time for working with E85 Cosmos for it's PLL to lock

        ' If no time server answers, NTPTimeInArray returns a fixed fallback date, and the log and
        ' upload timestamps then follow that clock.
        Utility.SetLocalTime(SetNetduinoTime.NTPTimeInArray)  'Get Time from Internet, Time Server and Sets it at Netduino
        Debug.Print("Current Date, Time from time server: " & DateTime.Now.ToString)
        ' Computed after the clock is set, so the first log line comes one full interval after
        ' startup.
        Dim NextTimeToWriteToSDcard As DateTime = DateTime.Now.AddSeconds(mWriteToSDcardIntervalInSeconds)
        Try
            ' Start failures are only printed; the loop keeps running and logs whatever p1Now
            ' holds.
            ReadSerialPoortP1.Start()
        Catch ex As Exception
            Debug.Print("SerialPort error :  " & ex.Message.ToString)
        End Try

        Try
            Server.Start()
        Catch ex As Exception
            Debug.Print("Server error :  " & ex.Message.ToString)
        End Try


        ' Runs after the defaults are in place. A missing file or card leaves the defaults
        ' unchanged, because readNetduinoConfig just returns False.
        readNetduinoConfig()

        Do


            ' Since the deadline is re-armed from the moment of writing, the log lines drift by
            ' however long each write took.
            If DateTime.Now > NextTimeToWriteToSDcard Then
                WriteToSDcard()
                NextTimeToWriteToSDcard = DateTime.Now.AddSeconds(mWriteToSDcardIntervalInSeconds)
            End If

            ' Sleeps until the earlier of the next server due time and the next SD write. Ticks
            ' times 0.0001 gives milliseconds: Cosm due in 20 s (200,000,000 ticks) and the SD
            ' write in 45 s gives Sleep(20000). Max(0) keeps an overdue deadline from producing a
            ' negative sleep.
            Thread.Sleep(Math.Max(0, Math.Min(CalcSleepTime(), NextTimeToWriteToSDcard.Ticks - DateTime.Now.Ticks)) * 0.0001)

            ' Static, so it keeps the day of the first pass. Once the date changes, the first
            ' wake-up after midnight reboots the device.
            Static Day As Integer = DateTime.Now.Day

            If Day <> DateTime.Now.Day Then
                Microsoft.SPOT.Hardware.PowerState.RebootDevice(False)   'Reboot at Midnight
            End If
            OnboardLed.Write(True)
            ' The onboard LED stays lit for the whole upload attempt. PulseCounter drives the same
            ' LED, so the two can overlap.
            EnsembleDataAndSendToDataServers()
            OnboardLed.Write(False)
        Loop

    End Sub



    ''' <summary>
    ''' Plain array lookup. An index outside the array throws IndexOutOfRangeException instead of
    ''' returning a default.
    ''' </summary>
    Public Function Choose(ByVal arToChoose() As Int32, ByVal Index As Integer) As Integer
        Return arToChoose(Index)
    End Function


    ''' <summary>
    ''' Parses lines of the form key := value, which is the layout the config command writes. Lines
    ''' without ":=" such as the header are skipped. On any exception, for example no card or file,
    ''' it returns False, and keys already applied stay applied.
    ''' </summary>
    Private Function readNetduinoConfig() As Boolean
        Dim strLine As String

        Try

            Using objReader As New StreamReader(cnstIniFileName)

                Do While True
                    strLine = objReader.ReadLine()
                    If strLine Is Nothing Then Exit Do
                    If strLine.IndexOf(":=") <> -1 Then ' App Set up

                        ' Text after ":=" is lowercased and trimmed, so " TRUE " and "true" both
                        ' count as true.
                        Dim strValue As String = strLine.Substring(strLine.IndexOf(":=") + 2).ToLower.Trim

                        ' Only the exact word true enables a flag; "yes" or "1" turns it off.
                        Dim bNewValue As Boolean = strValue = "true"
                        Dim intValue As Integer
                        Try
                            ' A non-numeric value such as "true" makes CInt throw, and the value
                            ' becomes 0; this is harmless because flag keys ignore the interval.
                            intValue = CInt(strValue)
                        Catch ex As Exception
                            intValue = 0
                        End Try

                        ' Every interval is floored at 15 seconds, so "CosmIntervalInSeconds := 5"
                        ' stores 15. The key is lowercased to match the lowercase Case labels.
                        SetDataServersValues(strLine.Substring(0, strLine.IndexOf(":=")).ToLower.Trim, Math.Max(15, intValue), bNewValue)

                    End If
                Loop
            End Using

        Catch ex As Exception
            Debug.Print("Error Reading File " & cnstIniFileName)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sets exactly one field per key and uses only the argument relevant to that key; unknown keys
    ''' fall through the Select and change nothing.
    ''' </summary>
    Public Sub SetDataServersValues(ByVal SelCase As String, ByVal intInterval As Integer, ByVal bNewValue As Boolean)


        Select Case SelCase
            Case mv(eMV.Cosm).ToLower
                arDataServers(eDataServer.Cosm).SendToServer = bNewValue

            Case mv(eMV.ThingSpeak).ToLower
                arDataServers(eDataServer.ThingSpeak).SendToServer = bNewValue

            Case mv(eMV.PVoutput).ToLower
                arDataServers(eDataServer.PVoutput).SendToServer = bNewValue

            Case mv(eMV.OpenEnergyMonitor).ToLower
                arDataServers(eDataServer.OpenEnergyMonitor).SendToServer = bNewValue

            Case mv(eMV.WriteToSDcard).ToLower
                mWriteToSDcard = bNewValue

            Case mv(eMV.WriteToSDcardIntervalInSeconds).ToLower
                mWriteToSDcardIntervalInSeconds = intInterval

            Case mv(eMV.CosmInterval).ToLower
                arDataServers(eDataServer.Cosm).TimeInterval = intInterval

            Case mv(eMV.OpenEnergyMonitorInterval).ToLower
                arDataServers(eDataServer.OpenEnergyMonitor).TimeInterval = intInterval

            Case mv(eMV.PVoutputInterval).ToLower
                arDataServers(eDataServer.PVoutput).TimeInterval = intInterval


            Case mv(eMV.ThingSpeakInterval).ToLower
                arDataServers(eDataServer.ThingSpeak).TimeInterval = intInterval

        End Select

    End Sub


    ''' <summary>
    ''' Interrupt handler for D13. It derives the wattage from the time since the previous pulse and
    ''' counts the pulse only when that wattage is plausible, which also filters contact bounce.
    ''' </summary>
    Private Sub PulseCounter()
        ' Static and starting one hour back, so the first pulse computes 1800 / 3600 = 0.5 W. That
        ' is below the 10 W floor, so the first pulse after startup is never counted.
        Static PreviousPulse As DateTime = DateTime.Now.AddHours(-1)
        Try
            OnboardLed.Write(True)
            ' Ticks difference over TicksPerSecond gives the seconds between pulses; 3.6 s gives
            ' 1800 / 3.6 = 500 W. Assigning the Double to Integer rounds it.
            Dim WattageNow As Integer = cnstWattageTicks / ((DateTime.Now.Ticks - PreviousPulse.Ticks) / TimeSpan.TicksPerSecond)  'Just a poor debounce to see if to pulse is valid , sounds a bit weird but measuring is built that way

            ' Accepts 10 to 5000 W, which is pulses from 180 s down to 0.36 s apart; a bounce 0.1
            ' s after a pulse computes 18000 W and is dropped.
            If WattageNow > 10 AndAlso WattageNow < 5000 Then
                soPulseMeter.intPulseCount += 1  ' 500w = 1pulse = 1800 Ticks, Heavy load > Less Ticks/Time > More Wattage
                soPulseMeter.intWattNow = WattageNow
            End If
            ' Updated even for rejected pulses, so a bounce restarts the interval that the next
            ' real pulse is measured from.
            PreviousPulse = DateTime.Now

            ' Keeps the LED visibly lit and holds the handler for 40 ms before the interrupt is
            ' re-armed.
            System.Threading.Thread.Sleep(40)

            OnboardLed.Write(False)

            Pin_D13.ClearInterrupt() 'Clears the interrupt so the next pulse can be caught

            Debug.Print("PulseCount " & soPulseMeter.intPulseCount.ToString)
            Debug.Print("Wattage " & soPulseMeter.intWattNow.ToString)
        Catch ex As Exception
            Debug.Print(" Error in PulseCounting : " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Scans indices iFirstServer through 7, and index i and i + 4 map to the same server, so the
    ''' search wraps round. Starting at 2 checks ThingSpeak, OpenEnergyMonitor, Cosm, then PVoutput.
    ''' It returns the first server that is enabled and due, or -1 when none is.
    ''' </summary>
    Private Function ValidDataServer(ByVal iFirstServer As Integer) As Integer
        'Which DataServer is next in line to receive Data ?
        Dim NowTicks As Long = DateTime.Now.Ticks
        Dim iNextDataServerToSend As Integer = -1 'Next -1 Means no Server Next for sending 
        ' The upper bound assumes OpenEnergyMonitor is 3, so 3 * 2 + 1 = 7 covers two laps of the
        ' four servers.
        For i As Integer = iFirstServer To eDataServer.OpenEnergyMonitor * 2 + 1  'Is a bit tricky , never mind just follow the borders GL
            If i = 0 OrElse i = 4 Then
                If arDataServers(eDataServer.Cosm).SendToServer AndAlso arDataServers(eDataServer.Cosm).NextTimeToSend <= NowTicks Then
                    iNextDataServerToSend = eDataServer.Cosm
                    Exit For
                End If
            End If
            If i = 1 OrElse i = 5 Then
                If arDataServers(eDataServer.PVoutput).SendToServer AndAlso arDataServers(eDataServer.PVoutput).NextTimeToSend <= NowTicks Then
                    iNextDataServerToSend = eDataServer.PVoutput
                    Exit For
                End If
            End If
            If i = 2 OrElse i = 6 Then
                If arDataServers(eDataServer.ThingSpeak).SendToServer AndAlso arDataServers(eDataServer.ThingSpeak).NextTimeToSend <= NowTicks Then
                    iNextDataServerToSend = eDataServer.ThingSpeak
                    Exit For
                End If
            End If
            If i = 3 OrElse i = 7 Then
                If arDataServers(eDataServer.OpenEnergyMonitor).SendToServer AndAlso arDataServers(eDataServer.OpenEnergyMonitor).NextTimeToSend <= NowTicks Then
                    iNextDataServerToSend = eDataServer.OpenEnergyMonitor
                    Exit For
                End If
            End If
        Next

        If iNextDataServerToSend <> -1 Then 'Calc to time next for sending data to the DataServer is
            ' Reschedules before anything is sent, so a failed connection still waits a full
            ' interval; 60 s adds 600,000,000 ticks to now.
            arDataServers(iNextDataServerToSend).NextTimeToSend = NowTicks + arDataServers(iNextDataServerToSend).TimeInterval * TimeSpan.TicksPerSecond
        End If

        Return iNextDataServerToSend
    End Function

    ''' <summary>
    ''' Returns the ticks until the soonest enabled server is due. It returns 0 as soon as any
    ''' server is overdue, and 100,000,000,000 ticks (10,000 s) when no server is enabled. Disabled
    ''' servers never shorten the sleep.
    ''' </summary>
    Private Function CalcSleepTime() As Long
        Const nextTickCheck As Int64 = 100000000000
        Dim NowTicks As Long = DateTime.Now.Ticks
        Dim tickDelta As Long
        Dim ticksToNext As Long = nextTickCheck
        For i As Integer = 0 To arDataServers.Length - 1

            If arDataServers(i).SendToServer Then
                tickDelta = arDataServers(i).NextTimeToSend - NowTicks

                If tickDelta <= 0 Then
                    ticksToNext = 0
                    Exit For
                Else
                    ' Keeps the smaller of the running minimum and this server's remaining ticks.
                    ticksToNext = If(ticksToNext < tickDelta, ticksToNext, tickDelta)
                End If

            End If
        Next
        Return ticksToNext
    End Function


    ''' <summary>
    ''' Serves at most one due server per call, in rotation. It resolves the host, opens a TCP
    ''' connection, then runs that server's branch.
    ''' </summary>
    Private Sub EnsembleDataAndSendToDataServers()

        ' Static, so it remembers the last server served; the next search starts just after it,
        ' which keeps one server from being served every time when several are due.
        Static ICurrentDataServerToSend As eDataServer = eDataServer.Cosm

        Dim sCommand As New StringBuilder
        ' After OpenEnergyMonitor the search starts again at 0; otherwise it starts at the
        ' following server, for example after PVoutput (1) it starts at 2.
        Dim NextDataServer As Integer = ValidDataServer(If(ICurrentDataServerToSend = eDataServer.OpenEnergyMonitor, 0, ICurrentDataServerToSend + 1)) 'Check for update OpenEnergyMonitor the next server will always be DataServer 0
        If NextDataServer = -1 Then Return 'No need for an update yet
        ICurrentDataServerToSend = NextDataServer

        Dim arHosts() As String = New String() {cnstHOSTCosm, cnstHostPVoutput, cnstHostThingSpeak, cnstHostOpenEnergyMonitor}
        Try
        ' Uses the first address that DNS returns. A lookup or connect failure ends in the outer
        ' Catch, with the server already rescheduled by ValidDataServer.
        Dim remoteEP As New IPEndPoint(Dns.GetHostEntry(arHosts(ICurrentDataServerToSend)).AddressList(0), cnstDataServerPort)


        Using sSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' NoDelay sends the request without Nagle buffering. The send timeout is 3 s and the
            ' receive timeout 1 s; no reply is ever read.
            sSocket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, True)
            sSocket.SendTimeout = 3000
            sSocket.ReceiveTimeout = 1000
            sSocket.Connect(remoteEP)

            Try

                Select Case ICurrentDataServerToSend
                    Case eDataServer.Cosm
                        ' Turning SendToServer off removes this server from ValidDataServer and
                        ' CalcSleepTime until SetDataServersValues enables it again.
                        arDataServers(eDataServer.Cosm).SendToServer = False
                    Case eDataServer.PVoutput

                        'https://pvoutput.org/aboutapi.html#note_addstatus
                        ' &v3=1000&v4=750  Consumerend  is generated on the PVoutput site Energy to/from Electricity grid

                        Static PreviousPulseCount As Integer = soPulseMeter.intPulseCount
                        ' The static count starts equal to the current count on the first PVoutput
                        ' turn, so nothing is sent then, or later unless new pulses have arrived
                        ' since the last send.
                        If PreviousPulseCount <> soPulseMeter.intPulseCount Then
                            PreviousPulseCount = soPulseMeter.intPulseCount
                            sCommand.Clear()
                            ' v1 is the pulse count times 0.5 with no decimals, so 1234 pulses
                            ' send 617. The date and time come from the local clock that was set
                            ' at startup.
                            sCommand.Append("GET /service/r2/addstatus.jsp?key=" & cnstApikeyPVoutput & "&sid=" & cnstSIDPVoutput & "&d=" & DateTime.Now.ToString("yyyyMMdd") & "&t=" & DateTime.Now.ToString("HH:mm") & "&v1=" & (soPulseMeter.intPulseCount * cnstPulsesToWatt).ToString("F0"))
                            sCommand.Append("&v2=" & soPulseMeter.intWattNow.ToString)
                            Debug.Print("Write to PVoutput Watt   : " & (soPulseMeter.intPulseCount * cnstPulsesToWatt).ToString("F0"))
                            Debug.Print("Write to PVoutput WattNow: " & soPulseMeter.intWattNow.ToString)

                            ' Sends a raw HTTP/1.1 GET, ending with an empty line, on the already
                            ' connected socket; the endpoint argument repeats the connected
                            ' address.
                            sSocket.SendTo(Encoding.UTF8.GetBytes(sCommand.ToString & " HTTP/1.1" & vbCrLf & "Host: pvoutput.org" & vbCrLf + vbCrLf), remoteEP)
                        End If

                    Case eDataServer.ThingSpeak
                        arDataServers(eDataServer.ThingSpeak).SendToServer = False

                    Case eDataServer.OpenEnergyMonitor
                        arDataServers(eDataServer.OpenEnergyMonitor).SendToServer = False

                End Select


            Catch ex As Exception
                Debug.Print("Error Writing To DataServer : " & ex.Message.ToString)
            End Try
        End Using
        Catch ex As Exception
            Debug.Print("Error Connecting To DataServer : " & ex.Message.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Appends one semicolon-separated line to a per-day file under a per-month folder on the card.
    ''' A new file first gets a header row. Any I/O error is only printed.
    ''' </summary>
    Private Sub WriteToSDcard()
        'File structure : \SD\YYYYMM/YYYYMMDD.log

        If mWriteToSDcard = False Then Return


        Dim path As String = "\SD\" & DateTime.Now.ToString("yyyyMM")
        Dim filename As String = path & "\" & DateTime.Now.ToString("yyyyMMdd") & ".log"
        Try

            ' Both the directory and the header are created only when the day's file is new, so
            ' the header appears once per file.
            If File.Exists(filename) = False Then 'create a file to write to.

                If Directory.Exists(path) = False Then
                    Directory.CreateDirectory(path)
                End If

                Using sw As StreamWriter = New StreamWriter(filename, True)
                    sw.WriteLine("Time;SolarNow;ConsumedNow;ConsumedHigh;ConsumedLow;SolarHigh;SolarLow;Gas")
                End Using
            End If

            Using sw As StreamWriter = New StreamWriter(filename, True)

                ' The time column is the time of the last received telegram, not the time of
                ' writing; the seven values use two decimals in the same order as the header.
                Dim sbData As New StringBuilder(p1Now.LastTimeReceivedTelegram.ToString("HH:mm") & _
                                                ";" & p1Now.CurrentSolarDelivery.ToString(cnstDecimals) & _
                                                ";" & p1Now.CurrentPowerConsumption.ToString(cnstDecimals) & _
                                                ";" & p1Now.ConsumedElectricityHighTariff.ToString(cnstDecimals) & _
                                                ";" & p1Now.ConsumedElectricityLowTariff.ToString(cnstDecimals) & _
                                                ";" & p1Now.SolarDeliveryHighTariff.ToString(cnstDecimals) & _
                                                ";" & p1Now.SolarDeliveryLowTariff.ToString(cnstDecimals) & _
                                                ";" & p1Now.ConsumedGas.ToString(cnstDecimals))

                ' Turns decimal points into commas, so 123.456 is written as 123,46. The time uses
                ' ':' and is left untouched.
                sw.WriteLine(sbData.Replace(".", ",").ToString)
                Debug.Print("Writing to SD Card OKÉ")
            End Using

        Catch ex As Exception

            Debug.Print("Error Writing to SD Card")
        End Try

    End Sub

    ''' <summary>
    ''' Prints the current p1Now readings and the tariff to the debug output.
    ''' </summary>
    Private Sub DispVars()

        Debug.Print(p1Now.LastTimeReceivedTelegram.ToString)
        Debug.Print(p1Now.ConsumedElectricityLowTariff.ToString)
        Debug.Print(p1Now.ConsumedElectricityHighTariff.ToString)
        Debug.Print(p1Now.ConsumedGas.ToString)
        Debug.Print(p1Now.SolarDeliveryHighTariff.ToString)
        Debug.Print(p1Now.SolarDeliveryLowTariff.ToString)


        Debug.Print(If(p1Now.CurrentElectricityTariff = ElectricityTariff.Low, "Night (Low)", "Day (High)"))
        Debug.Print(p1Now.CurrentSolarDelivery.ToString)
        Debug.Print(p1Now.CurrentPowerConsumption.ToString)

    End Sub

    ''' <summary>
    ''' Runs a single-threaded command server on cnstServerPort. Requests are handled one at a time
    ''' on one accepting socket, and each connection is closed after one request.
    ''' </summary>
    Public Class WebServer
        Dim serverThread As Thread = Nothing
        Public Sub New()
            serverThread = New Thread(New ThreadStart(AddressOf StartServer))
            ' Below-normal priority keeps web handling from delaying the main send loop and the
            ' pulse interrupts.
            serverThread.Priority = ThreadPriority.BelowNormal
        End Sub

        Public Sub Start()
            serverThread.Start()
        End Sub
        ''' <summary>
        ''' The outer loop rebuilds the listening socket after a bind or listen error, 500 ms later.
        ''' The inner loop accepts connections indefinitely on the same socket.
        ''' </summary>
        Private Sub StartServer()

            'the following line of code displays the IP address and ports that the sample server is listening on
            ListIP(MainClassReadoutP1Poort.cnstServerPort)  'Show Info About the IP Adresses build on the Netduino

            Dim bRequestIsHandled As Boolean = False

            Do While True

                Try

                    If Not bRequestIsHandled Then                       'Thread lock to preferent sharing data when two or more browsers makes simultanneous request
                        Using newskt As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                            newskt.ReceiveTimeout = 4000              'Could be it blocks , so let the thread not be hangen forever
                            newskt.SendTimeout = 4000

                            If Not bRequestIsHandled Then
                                newskt.Bind(New IPEndPoint(IPAddress.Any, cnstServerPort)) 'No need to put in a Delay befor the bind , it sleeps just long enough to finish the previous session request from netduino
                                ' A backlog of 1 queues at most one waiting connection while a
                                ' request is being handled.
                                newskt.Listen(1)
                            End If

                            Do While True

                                Try
                                    If Not bRequestIsHandled Then

                                        Using s As Socket = newskt.Accept              ' Returns once a connection has been made

                                            s.ReceiveTimeout = 4000              'Could be it blocks , so let the thread not be hangen forever
                                            s.SendTimeout = 4000

                                            ' Waits up to 50 ms (50000 microseconds) for request
                                            ' data, then reads exactly what has arrived in one
                                            ' Receive; a request split across packets is seen only
                                            ' in part.
                                            If s.Poll(50000, SelectMode.SelectRead) Then 'Was a useful check for me in my testing
                                                Dim arReceiveBuffer(s.Available - 1) As Byte
                                                If s.Receive(arReceiveBuffer) > 0 Then 'Receive the Data (if Any) from the browsers request
                                                    Dim strResponse As String = ""
                                                    If bRequestIsHandled = False Then
                                                        bRequestIsHandled = True
                                                        strResponse = ServerRequest(New String(Encoding.UTF8.GetChars(arReceiveBuffer)), s)           'Perform default actions on browser request
                                                        bRequestIsHandled = False
                                                    End If
                                                    ' A Nothing response means the handler either wrote
                                                    ' straight to the socket (download, directory) or
                                                    ' chose to ignore the request. The length passed is
                                                    ' the character count, which equals the byte count
                                                    ' only for ASCII text.
                                                    If strResponse IsNot Nothing Then s.Send(Encoding.UTF8.GetBytes(strResponse), 0, strResponse.Length, SocketFlags.None) 'Send Message To Browser when not binaryStream

                                                End If
                                            End If
                                            s.Close() 'Always close the socket, need to work with IE
                                        End Using
                                    End If

                                Catch exU As Exception
                                    Debug.Print(exU.Message.ToString)
                                End Try

                            Loop

                        End Using
                    End If

                Catch ex As Exception
                    'an error has occured with either listening on the port or while processing a user request.  Ignore the request and begin listening again
                End Try

                Thread.Sleep(500)


            Loop

        End Sub

        ''' <summary>
        ''' Trims a raw GET request down to its path, splits it on ':' into words, applies the
        ''' per-address password gate, then dispatches on the first word. It returns HTML or a full
        ''' HTTP response to send, or Nothing.
        ''' </summary>
        Private Function ServerRequest(ByVal strRequest As String, ByVal sktServer As Socket) As String
            ' Static, so a single session is shared by all clients: one address stays authorised
            ' until this time.
            Static dtPassUntil As DateTime = DateTime.Now
            Static strPassedAddress As String = ""
            Dim strRequestCleaned As String = ""
            Dim strQuestion As String

            If strRequest.Length > 5 Then  'An Request without ... / HTTP 1/1  
                ' Drops the first five characters, which are "GET /" for a GET request, and
                ' lowercases everything, so every command and argument match is done in lowercase.
                strRequestCleaned = strRequest.Substring(5, strRequest.Length - 5).ToLower     'Remove GET / from request

            Else
                Return Nothing  'When it happens , ignore
            End If


            Dim iIndex As Integer = strRequestCleaned.IndexOf("http/1")
            If iIndex = -1 Then
                Return Nothing
            Else
                ' Cuts just before the space ahead of the protocol: "now http/1.1..." has "http/1"
                ' at 4, so this keeps "now".
                strRequestCleaned = strRequestCleaned.Substring(0, iIndex - 1)
            End If


            ' "config:cosm:false" becomes three words: config, cosm and false.
            Dim strWords() As String = strRequestCleaned.Split(":"c)  'Devide commandline in "words"
            Debug.Print("Command received:" & strWords(0))


            Dim strClientAddress As String = CType(sktServer.RemoteEndPoint, IPEndPoint).Address.ToString
            ' A password is needed when the session has expired or the caller is a different
            ' address. A correct password from a new address takes the session over from the
            ' previous one.
            If DateTime.Now > dtPassUntil OrElse strClientAddress <> strPassedAddress Then
                ' The word compared is already lowercase, so only a password constant made of
                ' lowercase characters can ever match.
                If strWords(0) = cnstPasswordForWebServer Then
                    ' Grants five minutes from the moment of the password request. Later commands
                    ' do not extend it.
                    dtPassUntil = DateTime.Now.AddMinutes(5)
                    strPassedAddress = strClientAddress
                    Return Message("Pass correct, 5 minutes remaining")
                Else
                    Return Message("Pass Needed")
                End If


            End If

            Select Case strWords(0)
                Case "config" 'Setup variables, it's a simple version without error checking 
                    strQuestion = "Command : Config, "

                    strQuestion &= "File " & cnstIniFileName

                    If strWords.Length = 3 Then

                        ' Unlike the INI reader, anything but "false" counts as true here, so
                        ' "config:cosm:yes" enables Cosm.
                        Dim bNewValue As Boolean = strWords(2).Trim <> "false"
                        Dim intValue As Integer
                        Try
                            intValue = CInt(strWords(2).Trim)
                        Catch ex As Exception
                            intValue = 0
                        End Try

                        ' The key is already lowercase from the request, which matches the
                        ' lowercase Case labels in SetDataServersValues; the interval floor of 15
                        ' seconds applies here too.
                        SetDataServersValues(strWords(1), Math.Max(15, intValue), bNewValue)

                        If Directory.Exists("\sd\") Then

                            If File.Exists(cnstIniFileName) Then
                                ' The file is deleted before writing, so the append-mode
                                ' StreamWriter writes a fresh file instead of adding to the old
                                ' one.
                                File.Delete(cnstIniFileName) 'Delete is needed
                            End If

                            Using sw As StreamWriter = New StreamWriter(cnstIniFileName, True)
                                sw.WriteLine(vbCrLf + "NetduinoPlus Ini file")
                                Dim sbValues As New StringBuilder
                                For i As Integer = 0 To 3
                                    ' Writes each server's flag and interval under the keys mv(i *
                                    ' 2) and mv(i * 2 + 1), in the key := value form that
                                    ' readNetduinoConfig parses back.
                                    sbValues.AppendLine(vbCrLf + mv(i * 2) & " := " & arDataServers(i).SendToServer.ToString)
                                    sbValues.AppendLine(mv(i * 2 + 1) & " := " & arDataServers(i).TimeInterval.ToString)
                                Next
                                sbValues.AppendLine(vbCrLf + mv(eMV.WriteToSDcard) & " := " & mWriteToSDcard.ToString)
                                sbValues.AppendLine(mv(eMV.WriteToSDcardIntervalInSeconds) & " := " & mWriteToSDcardIntervalInSeconds.ToString)

                                sw.Write(sbValues.ToString)

                            End Using
                        End If


                        ' ReadIniFile re-reads the file it just wrote, applying it again and
                        ' echoing its lines into the reply.
                        Return Message("Change Value " & strWords(1) & " to " & strWords(2).Trim & ReadIniFile())

                    Else
                        Return Message(strQuestion & ReadIniFile())

                    End If

                Case "telegram"
                    Dim arstrLines() As String
                    ' Holds the lock on sbTelegram while its text is copied, so no other code
                    ' locking the same object can change it during the copy.
                    SyncLock sbTelegram
                        ' CType(vbCrLf, Char) takes only the carriage return, so every line after
                        ' the first keeps its leading line feed, which HTML ignores.
                        arstrLines = sbTelegram.ToString.Split(CType(vbCrLf, Char))
                    End SyncLock
                    Dim tmp As String = ""
                    For i As Int32 = 0 To arstrLines.Length - 1
                        tmp &= "<br />" & arstrLines(i)
                    Next
                    Return Message("Command Telegram: " & DateTime.Now.ToString & " <br />  <br /> " & tmp)

                Case "email"

                    Return Message("Email send")

                Case "now"

                    Return ("<html><body> Command Now <br /><br /> LastTimeReceivedTelegram: " & p1Now.LastTimeReceivedTelegram.ToString & _
                            "<br /> " & "ConsumedElectraNight: " & p1Now.ConsumedElectricityLowTariff.ToString(cnstDecimals) & _
                            "<br /> " & "ConsumedElectraDay: " & p1Now.ConsumedElectricityHighTariff.ToString(cnstDecimals) & _
                            "<br /> " & "ConsumedGas: " & p1Now.ConsumedGas.ToString(cnstDecimals) & _
                            "<br /> " & "SolarDeliveryDay: " & p1Now.SolarDeliveryHighTariff.ToString(cnstDecimals) & _
                            "<br /> " & "SolarDeliveryNight: " & p1Now.SolarDeliveryLowTariff.ToString(cnstDecimals) & _
                            "<br /> " & "ElectraRate: " & If(p1Now.CurrentElectricityTariff = ElectricityTariff.Low, "Night (Low)", "Day (High)").ToString & _
                            "<br /> " & "CurrentSolarDeliver: " & p1Now.CurrentSolarDelivery.ToString(cnstDecimals) & _
                            "<br /> " & "CurrentConsumingElectra: " & p1Now.CurrentPowerConsumption.ToString(cnstDecimals) & _
                            "<br /> " & "Solar soMeter Deliver Now: " & soPulseMeter.intWattNow.ToString & _
                            "<br /> " & "Solar soMeter Total KWH: " & (soPulseMeter.intPulseCount * cnstPulsesToWatt * 0.001).ToString(cnstDecimals) & " </body></hmtl>")

                Case "googlegauge_w_kw_temp"
                    ' Despite the names, these are the sums of the high- and low-tariff totals,
                    ' formatted to two decimals.
                    Dim ElectraWattNow As String = (p1Now.ConsumedElectricityHighTariff + p1Now.ConsumedElectricityLowTariff).ToString(cnstDecimals)
                    Dim slrWattNow As String = (p1Now.SolarDeliveryHighTariff + p1Now.SolarDeliveryLowTariff).ToString(cnstDecimals)
                    Dim gasAmount As String = p1Now.ConsumedGas.ToString(cnstDecimals)

                    ' Starts with a status line and headers, so the browser gets a real HTTP/1.0
                    ' JSON response; Message replies have no headers and go out as bare HTML.
                    Return "HTTP/1.0 200 OK" & vbCr & vbLf & _
                           "Content-Type: application/json" & vbCr & vbLf & vbCr & vbLf & _
                        "{" & Chr(34) & "field1" & Chr(34) & ":" & Chr(34) & ElectraWattNow & Chr(34) & "," & _
                             Chr(34) & "field2" & Chr(34) & ":" & Chr(34) & slrWattNow & Chr(34) & "," & _
                             Chr(34) & "field4" & Chr(34) & ":" & Chr(34) & gasAmount & Chr(34) & "}" & _
                           vbCr & vbLf

                Case "delete"
                    If strWords.Length <> 2 Then Return Nothing
                    ' SdCardPath returns Nothing for any path containing a ".." segment, and the
                    ' request is then ignored.
                    Dim strFilename As String = SdCardPath(strWords(1))
                    If strFilename Is Nothing Then Return Nothing
                    Dim Response As String = "FILE Not Found : "

                    If File.Exists(strFilename) Then
                        File.Delete(strFilename)
                        Response = "File Delete : "
                    End If
                    Return Message(Response & strFilename)

                Case "directory"
                    Try
                        Dim arDirectoryToSearch() As String = New String() {"\SD\"} 'For Future Compatn, There should be put more START Directories

                        For Each d As String In arDirectoryToSearch
                            If Directory.Exists(d) Then
                                ' ProcessDirectory writes the listing straight to the socket; the
                                ' Select then falls through to Return Nothing, so nothing else is
                                ' sent.
                                ProcessDirectory(d, sktServer)
                            End If
                        Next
                    Catch ex As Exception
                    End Try

                Case "download"
                    If strWords.Length <> 2 Then Return Nothing

                    Try
                        Dim strFilename As String = SdCardPath(strWords(1))
                        If strFilename Is Nothing Then Return Nothing

                        If File.Exists(strFilename) = True Then
                            ' Opened read-only. The headers go out first, with Content-Length
                            ' taken from the stream length.
                            Using ReadFileStream As New FileStream(strFilename, FileMode.Open, FileAccess.Read)  'ReadOnly the file
                                Dim Response As String = "HTTP/1.0 200 OK" & vbCr & vbLf & _
                                                         "Content-Type: text/plain" & vbCr & vbLf & _
                                                         "Content-Disposition: attachment; filename=" & strFilename & vbCr & vbLf & _
                                                         "Content-Length: " & ReadFileStream.Length.ToString & vbCr & vbLf & _
                                                         "Connection: close" & vbCr & vbLf & _
                                                         vbCr & vbLf
                                sktServer.Send(Encoding.UTF8.GetBytes(Response), Response.Length, SocketFlags.None) 'Send the Response

                                Const TransferBufferSize As Integer = 1024
                                Dim arTransferBuffer(TransferBufferSize - 1) As Byte
                                Dim ReadSize As Integer
                                ' Copies the file in 1 KB blocks until Read returns 0; the last
                                ' block sends only ReadSize bytes.
                                Do
                                    ReadSize = ReadFileStream.Read(arTransferBuffer, 0, arTransferBuffer.Length)
                                    If ReadSize = 0 Then Exit Do
                                    sktServer.Send(arTransferBuffer, ReadSize, SocketFlags.None) 'Send the Response
                                Loop

                            End Using
                        Else
                            Return Message("File Not Found : " & strFilename)
                        End If
                    Catch ex As Exception

                    End Try
                Case "netduino"

                    ' Reboots only on the second word "reboot"; the help text's mixed case still
                    ' works because the request is lowercased.
                    If strWords(1) = "reboot" Then
                        Microsoft.SPOT.Hardware.PowerState.RebootDevice(False) 'Reset the  NetduinoPlus
                    End If

                Case Else

                    Dim strDescriptionBool As String = " : True or False<br />"
                    Dim strDescriptionConfig As String = "Config : "

                    Return Message("Unknown Command: " & strWords(0) & _
                                    "<br /><br /><br /><br />Valid Commands are :<br /><br />" & _
                                    "Netduino : ReBoot<br />" & _
                                    "DownLoad : [path\Filename]<br />" & _
                                    "Directory<br /><br />" & _
                                    "Telegram<br />" & _
                                    "Delete : [Path\FileName]<br />" & _
                                    "Now<br /><br />" & _
                                    "Config<br />" & _
                                    strDescriptionConfig & mv(eMV.Cosm) & strDescriptionBool & _
                                    strDescriptionConfig & mv(eMV.CosmInterval) & " : 15 to xxxx  Seconds<br />" & _
                                    strDescriptionConfig & mv(eMV.OpenEnergyMonitor) & strDescriptionBool & _
                                    strDescriptionConfig & mv(eMV.OpenEnergyMonitorInterval) & " : 15 to xxxx  Seconds<br />" & _
                                    strDescriptionConfig & mv(eMV.PVoutput) & strDescriptionBool & _
                                    strDescriptionConfig & mv(eMV.PVoutputInterval) & " : 15 to xxxx  Seconds<br />" & _
                                    strDescriptionConfig & mv(eMV.ThingSpeak) & strDescriptionBool & _
                                    strDescriptionConfig & mv(eMV.ThingSpeakInterval) & " : 15 to xxxx  Seconds<br />" & _
                                    strDescriptionConfig & mv(eMV.WriteToSDcard) & strDescriptionBool & _
                                    strDescriptionConfig & mv(eMV.WriteToSDcardIntervalInSeconds) & " : 30 to xxxx Seconds<br />")


            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Wraps text in a minimal HTML page with no HTTP status line or headers.
        ''' </summary>
        Private Function Message(ByVal strMessage As String) As String
            Return "<html><body> " & strMessage & "</body></hmtl>"
        End Function
        Private Function ReplaceS(ByVal strFilename As String) As String
            Dim sbFilename As New System.Text.StringBuilder(strFilename)
            Return sbFilename.Replace("/", "\").ToString

        End Function

        ''' <summary>
        ''' Maps a requested path onto the SD card after turning '/' into '\'. "logs/a.log" becomes
        ''' "\sd\logs\a.log", "sd/a.log" becomes "\sd\a.log", and "\a.log" becomes "\sd\a.log". A
        ''' path that already starts with "\sd\" is left as it is.
        ''' </summary>
        Private Function SdCardPath(ByVal strRequested As String) As String
            Dim strFilename As String = ReplaceS(strRequested)
            If strFilename.IndexOf("\") <> 0 Then
                If strFilename.IndexOf("sd\") = 0 Then
                    strFilename = "\" & strFilename
                Else
                    strFilename = "\sd\" & strFilename
                End If
            Else
                If strFilename.IndexOf("\sd\") <> 0 Then
                    strFilename = "\sd" & strFilename
                End If
            End If
            ' Appending "\" lets a trailing ".." also match "\..\", so "\sd\.." is rejected just
            ' like "\sd\..\x".
            If (strFilename & "\").IndexOf("\..\") <> -1 Then Return Nothing
            Return strFilename
        End Function

        ''' <summary>
        ''' Reloading through readNetduinoConfig both re-applies the settings and checks that the
        ''' file can be read. Each line comes back prefixed with a break tag, and any failure gives
        ''' an empty string.
        ''' </summary>
        Private Function ReadIniFile() As String
            Dim strIniLines As String = ""
            Dim strline As String
            Try
                If readNetduinoConfig() Then
                    Using objReader As New StreamReader(cnstIniFileName)
                        Do While True
                            strline = objReader.ReadLine()
                            If strline Is Nothing Then Exit Do
                            strIniLines &= "<br />" & strline

                        Loop

                    End Using

                End If
                Return strIniLines
            Catch ex As Exception
                Return ""
            End Try

        End Function
        ''' <summary>
        ''' Depth-first walk: each directory's files are sent before its subdirectories. The byte
        ''' count adds 6 for the "&lt;br /&gt;" suffix.
        ''' </summary>
        Private Sub ProcessDirectory(ByVal strTargetDirectory As String, ByVal Server As Socket)
            Dim fileEntries() As String = Directory.GetFiles(strTargetDirectory)
            ' Loop through and send the files
            For Each fileName As String In fileEntries
                Server.Send(Encoding.UTF8.GetBytes(fileName & "<br />"), fileName.Length + 6, SocketFlags.None) 'Send the Response
            Next

            Dim subdirectoryEntries() As String = Directory.GetDirectories(strTargetDirectory)
            ' Recurse into subdirectories of this directory.
            For Each subdirectory As String In subdirectoryEntries
                ProcessDirectory(subdirectory, Server)
            Next
        End Sub


        ''' <summary>
        ''' Debug output only: each interface's address, the given port and its subnet mask.
        ''' </summary>
        Private Sub ListIP(ByVal port As Integer)
            Dim interfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
            For Each ni As NetworkInterface In interfaces
                Debug.Print("LOCAL IP:  " & ni.IPAddress & " -Port- " & port.ToString + "   -SubMask- " & ni.SubnetMask)
            Next
        End Sub

    End Class

    Public Class SetNetduinoTime

#Region "Set Time from Internet Time Server"

        ''' <summary>
        ''' Tries the time servers in list order and returns the first answer. Repeated names give
        ''' those servers a second try. If all fail, a fixed fallback date is returned, so callers
        ''' always get a value.
        ''' </summary>
        Public Shared Function NTPTimeInArray() As DateTime
            Dim TimeServer() As String = New String() {"nist1-ny.ustiming.org", "nist.time.nosc.us", "time-a.nist.gov", "nist1-ny.ustiming.org", "nist.time.nosc.us"}
            For j As Integer = 0 To TimeServer.Length - 1
                Try
                    Return NTPTime(TimeServer(j))
                Catch ex As Exception
                    Debug.Print("Time server is not available, so go to next server")
                End Try
            Next

            Return New DateTime(1985, 5, 12, 9, 1, 10)
        End Function

        ''' <summary>
        ''' Performs one NTP request over UDP port 123 and converts the server's transmit timestamp
        ''' to local time with a fixed daylight-saving rule. A DNS or socket failure throws, and
        ''' NTPTimeInArray moves on to the next server.
        ''' </summary>
        Private Shared Function NTPTime(ByVal TimeServer As String) As DateTime
            Dim remoteEP As New IPEndPoint(Dns.GetHostEntry(TimeServer).AddressList(0), 123)

            Dim sSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            ' NTP Data Format sould be 48 bytes long, with the first byte set to &B00011011 or decimal 27
            ' http://tools.ietf.org/html/rfc1305
            Dim arData(47) As [Byte]
            Array.Clear(arData, 0, 48)
            arData(0) = 27 ' &B00011011


            sSocket.SendTimeout = 5000
            ' Five-second timeouts stop an unanswered request from blocking startup forever; the
            ' socket is closed before the exception is passed on.
            sSocket.ReceiveTimeout = 5000
            Try
                sSocket.SendTo(arData, remoteEP)
                sSocket.Receive(arData)
            Catch ex As Exception
                sSocket.Close()
                Throw
            End Try

            ' The NTP Timestamp reside in bytes 40-47
            ' if you split this 8 bytes into two Uint32. The first 32 is the seconds part while the second Uint32
            ' is the fractional part. This is the Timestamp when the time was transmitted from the Time Server
            ' NTP Timestamp Format ( From RFC 1305 ) http://tools.ietf.org/html/rfc1305
            '
            ' 0                   1                   2                   3
            '  0 1 2 3 4 5 6 7 8 9 0 1 2 3 4 5 6 7 8 9 0 1 2 3 4 5 6 7 8 9 0 1
            ' +-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
            ' |                          Seconds                              |
            ' +-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
            ' |                    Seconds Fraction (0-padded)                |
            ' +-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
            '
            ' To be more precise about the fraction ,  1 / 2^32 * 0x1P32
            '
            '   int:ulong
            '      (a) 0x00000000	= 0
            '      (b) 0x00000001	= 1 /0x1p32= 1/4294967296 =0.000000000232830643653870 (e-10)
            '      (c) 0x00000002	= 2 / 0x1p32	= 0.000000000465661287307739
            '      (d) 0x00000003	= 3 / 0x1p32	= 0.000000000698491930961609 (e-10)
            '      (e) 0x00000004	= 4 / 0x1p32	= 0.000000000931322574615478 (e-10)
            '      (f) 0xffffffff	= 4294967295 / 0x1p32	= 0.999999999767169356346130 (e-10)
            '
            '   TimeSpan: System.TimeSpan.TicksPerMillisecond; =    	10000
            ' one tick = 100 nanoseconds. = 100 * e-9
            '



            Dim offset As Byte = 40
            ' Int64 holds the unsigned 32-bit seconds without going negative while the four
            ' big-endian bytes are shifted in.
            Dim intPart As Int64 = 0
            Dim fraPart As Int64 = 0
            For i As Integer = 0 To 3
                'Shift the seconds part in byte by byte
                intPart = intPart << 8 Or arData(offset + i)
            Next

            For i As Integer = 4 To 7
                'Shift the fraction part in byte by byte
                fraPart = fraPart << 8 Or arData(offset + i)
            Next

            ' Seconds times 1000, plus the fraction scaled by 1000 / 2^32; a fraction of
            ' 0x80000000 adds 500 ms.
            Dim milliSeconds As Int64 = CLng(intPart * 1000L + (fraPart * 1000L) / 4294967296.0)

            sSocket.Close()

            Dim dateTimeSpan As New TimeSpan(milliSeconds * TimeSpan.TicksPerMillisecond)
            ' The NTP epoch; adding the span gives UTC.
            Dim Tijd As New DateTime(1900, 1, 1)
            Tijd += dateTimeSpan
            ' Day Saving Time 
            If (Tijd.Month < 3) OrElse (Tijd.Month > 10) Then 'Are the Months Jan,Feb,Nov,Dec
                ' The result is UTC plus one hour in winter and plus two hours in summer; November
                ' to February always get one hour.
                Return Tijd.AddHours(1)
            ElseIf (Tijd.Month > 3) AndAlso (Tijd.Month < 10) Then   ' Are the Months Apr to Sep
                Return Tijd.AddHours(2)
            ElseIf (Tijd.Month = 3) Then  'Could be this Month:March = Depends on the Last sunday , 
                ' Day minus DayOfWeek (Sunday = 0) is the date of the latest Sunday. A value of 25
                ' or more means the month's last Sunday has passed, so a Tuesday the 27th gives 25
                ' and summer time.
                If (Tijd.Day - Tijd.DayOfWeek) < 25 Then Return Tijd.AddHours(1) Else Return Tijd.AddHours(2)
            Else  ' So the Rest must be the Month October
                If (Tijd.Day - Tijd.DayOfWeek) < 25 Then Return Tijd.AddHours(2) Else Return Tijd.AddHours(1)
            End If

        End Function

#End Region

    End Class

End Module
