Imports System
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware
Imports Microsoft.SPOT.Net
Imports System.Net
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.IO
Imports System.Threading
Imports System.Text
Imports SecretLabs.NETMF.Hardware.NetduinoPlus

Namespace NetduinoPlusApplication1.P1Poort

    ''' <summary>
    ''' Module owns the state shared by three threads: the serial reader thread fills sbTelegram,
    ''' the main loop decodes it into p1Now every 30 seconds and uploads to one logging server per
    ''' pass, and the web server thread answers HTTP commands from the same p1Now and sbTelegram. A
    ''' separate interrupt handler counts pulses on pin D10 into soPulseMeter.
    ''' </summary>
    Module MainClassReadoutP1Poort
        ''' <summary>
        ''' Local port on which WebServer listens for browser commands; outgoing uploads use
        ''' cnstDataServerPort instead.
        ''' </summary>
        Private Const cnstServerPort As Integer = 8080
        ''' <summary>
        ''' Compared against the lowercased command segment of a request path, so only a lowercase
        ''' value can ever match; a match unlocks the delete command for five minutes for the
        ''' calling IP address.
        ''' </summary>
        Private Const cnstPasswordForWebServer As String = "your_password_here"
        Private Const cnstDataServerPort As Integer = 80
        Private Const cnstWriteToSDcardIntervalInMinutes As Short = 30


        ''' <summary>
        ''' Each main loop pass sleeps this long and then uploads to a single server, and the three
        ''' servers take turns, so each one receives data every 90 seconds.
        ''' </summary>
        Private Const cnstSendToLoggingServersIntervalInMilliSeconds As Integer = 30000

        Private Const cnstHostPVoutput As String = "pvoutput.org"
        Private Const cnstApiPVoutput As String = "YOUR_PVOUTPUT_API_KEY"
        Private Const cnstSIDPVoutput As String = "YOUR_PVOUTPUT_SYSTEM_ID"

        Private Const cnstApiKeyThingSpeak As String = "YOUR_THINGSPEAK_API_KEY"
        Private Const cnstHostThingSpeak As String = "api.thingspeak.com"

        Private Const cnstApiKeyCosm As String = "YOUR_COSM_API_KEY"
        Private Const cnstFeedIdCosm As String = "YOUR_COSM_FEED_ID"
        Private Const cnstHOSTCosm As String = "api.pachube.com"

        ''' <summary>
        ''' Each Cosm field name ends with a comma so that appending a value yields one "name,value"
        ''' line of the CSV body built in EnsembleDataAndSendToDataServers.
        ''' </summary>
        Private Const cnstField1Cosm As String = "ElectraConsumedNow,"
        Private Const cnstField2Cosm As String = "SolarDeliverNow,"
        Private Const cnstField3Cosm As String = "GasConsumedToday,"
        Private Const cnstField4Cosm As String = "ElectraConsumedToday,"
        Private Const cnstField5Cosm As String = "EnergieConsumedHighTarif,"
        Private Const cnstField6Cosm As String = "EnergieConsumedLowTarif,"
        Private Const cnstField7Cosm As String = "SolarDeliverHighTarif,"
        Private Const cnstField8Cosm As String = "SolarDeliverLowTarif,"
        Private Const cnstField9Cosm As String = "GasConsumedTotal,"
        Private Const cnstField10Cosm As String = "SolarDeliverToday,"
        ''' <summary>
        ''' Two-decimal format used for every meter total sent or shown; 1234.5 becomes "1234.50".
        ''' </summary>
        Private Const cnstDecimals As String = "F2"


        Private Const cnstField11Cosm As String = "SolarWattNow,"
        Private Const cnstField12Cosm As String = "Solar_KWH_Today,"

        ''' <summary>
        ''' Energy of one pulse in watt-seconds: at 0.0005 kWh per pulse, one pulse is 0.5 Wh, which
        ''' is 1800 watt-seconds, so dividing this by the seconds between two pulses gives the
        ''' present power in watts.
        ''' </summary>
        Private Const cnstWattageTicks As Short = 1800
        ''' <summary>
        ''' kWh per pulse, so 2000 pulses make one kWh.
        ''' </summary>
        Private Const cnstPulsesToWatt = 0.0005F
        Public Server As New WebServer()
        Public ReadSerialPoortP1 As New ReadSerialP1poort()
        ''' <summary>
        ''' Holds the last complete telegram; every reader and writer takes SyncLock on this object,
        ''' so a decode or web reply never sees a half-replaced telegram.
        ''' </summary>
        Public sbTelegram As New StringBuilder()
        ''' <summary>
        ''' Meter readings captured at the first decode of each day; "today" figures are the present
        ''' totals minus these.
        ''' </summary>
        Public P1Historic As New P1Historic

        ''' <summary>
        ''' Latest decoded meter values, rewritten by DecodeTelegram and read by the upload code and
        ''' the web server.
        ''' </summary>
        Public p1Now As New P1DecodedTelegramInStructureVars
        Public soPulseMeter As SOpulseMeter
        ''' <summary>
        ''' Level interrupt on a high input: the handler must call ClearInterrupt before another
        ''' interrupt is delivered.
        ''' </summary>
        Public Pin_D10 As New InterruptPort(Pins.GPIO_PIN_D10, False, Port.ResistorMode.Disabled, Port.InterruptMode.InterruptEdgeLevelHigh)
        ''' <summary>
        ''' Starts the pulse counter, sets the clock, launches the serial and web threads, then
        ''' loops forever decoding and uploading.
        ''' </summary>
        Public Sub Main()


            AddHandler Pin_D10.OnInterrupt, AddressOf PulseCounter
            Pin_D10.EnableInterrupt()

            Dim ledGreen As OutputPort = New OutputPort(Pins.ONBOARD_LED, False)

            ' Waits five seconds before the first network use, the NTP query below.
            Thread.Sleep(5000)
            ' NTPTimeInArray does not throw; if every server fails it returns a fixed fallback
            ' time, so the clock is set to something before logging starts.
            Dim tmNtpTime As DateTime = SetNetduinoTime.NTPTimeInArray()
            Microsoft.SPOT.Hardware.Utility.SetLocalTime(tmNtpTime)
            Microsoft.SPOT.Debug.Print("Current Date, Time from time server: " + DateTime.Now.ToString())
            Dim dtimeSaveHistoricValueTovariable As DateTime = DateTime.Now.AddMinutes(cnstWriteToSDcardIntervalInMinutes)

            ' Each thread start is wrapped separately so a failure of one, such as the serial
            ' port, still lets the other run and the main loop continue.
            Try
                ReadSerialPoortP1.Start()
            Catch ex As Exception
                Debug.Print("SerialPort error :  " + ex.Message.ToString())
            End Try

            Try
                Server.Start()
            Catch ex As Exception
                Debug.Print("Server error :  " + ex.Message.ToString())
            End Try


            While (True)


                Thread.Sleep(cnstSendToLoggingServersIntervalInMilliSeconds)

                'Test To show that the loop is still runnung 
                ledGreen.Write(True)
                ' Decoding under the lock keeps the reader thread from clearing sbTelegram while
                ' it is being copied into a string.
                SyncLock sbTelegram
                    DecodeTelegram(sbTelegram.ToString())
                End SyncLock
                ' Runs after the decode so the upload uses values from the telegram just read; if
                ' no new telegram arrived, the previous values are sent again.
                EnsembleDataAndSendToDataServers()
                ledGreen.Write(False)
            End While
        End Sub

        ''' <summary>
        ''' Interrupt handler for the pulse input on D10: counts pulses and estimates present power
        ''' from the time since the previous pulse.
        ''' </summary>
        Private Sub PulseCounter()
            ' Static so the time survives between interrupts; starting one hour back makes the
            ' first power estimate 1800 / 3600 = 0.5 W instead of dividing by an unknown interval.
            Static dtimePreviousPulse As Date = DateTime.Now().AddHours(-1)
            Try
                soPulseMeter.intPulseCount += 1

                ' Watts equal 1800 watt-seconds divided by the pulse interval in seconds; pulses
                ' 3.6 seconds apart give 1800 / 3.6 = 500 W, pulses 1.8 seconds apart give 1000 W.
                soPulseMeter.intWattNow = cnstWattageTicks / ((DateTime.Now.Ticks - dtimePreviousPulse.Ticks) / TimeSpan.TicksPerSecond)
                dtimePreviousPulse = DateTime.Now()
                Debug.Print("PulseCount" + soPulseMeter.intPulseCount.ToString())
                Debug.Print("Wattage" + soPulseMeter.intWattNow.ToString())
                'Prevent a lot of interrupts
                Thread.Sleep(100)
                ' Re-arms the level-triggered port; without it no further pulses would be
                ' reported.
                Pin_D10.ClearInterrupt()
            Catch ex As Exception
                Debug.Print(" Error in PulseCounting : " + ex.Message.ToString())
            End Try
        End Sub

        ''' <summary>
        ''' Builds and sends the payload for one logging server per call, choosing the server in
        ''' rotation; any network or formatting error is printed and the next call moves on to the
        ''' next server anyway.
        ''' </summary>
        Private Sub EnsembleDataAndSendToDataServers()
            ' Write to DataServers; Multiply Watt quantity with 1000 => PVOutput uses Watt, not KiloWatt
            Dim strContent As New StringBuilder()
            Dim fSolarToday As Single = p1Now.SolarDeliveryDay + p1Now.SolarDeliveryNight
            Dim fElectraToday As Single = p1Now.ConsumedElectraDay + p1Now.ConsumedElectraNight
            ' Static, so the choice survives between calls; each case sets the next server before
            ' doing its work, which keeps the rotation ThingSpeak, PVoutput, Cosm going even when
            ' a send throws.
            Static eNextServer As eDataServer = eDataServer.ThingSpeak
            Try
                Select Case eNextServer
                    Case eDataServer.Cosm
                        eNextServer = eDataServer.ThingSpeak
                        'Wait for results
                        Debug.Print(" Write to Cosm ")

                        strContent.Clear()
                        ' Present power is converted from kW to W, so a telegram value of 0.35 kW
                        ' is sent as 350.
                        strContent.Append(cnstField1Cosm + (p1Now.CurrentConsumingElectra * 1000).ToString + vbCrLf + cnstField2Cosm + (p1Now.CurrentSolarDeliver * 1000).ToString + vbCrLf)
                        ' Daily figures subtract the day-start baseline from the present total:
                        ' gas at 1234.50 with a baseline of 1230.25 is sent as "4.25".
                        strContent.Append(cnstField3Cosm + (p1Now.ConsumedGas - P1Historic.GasToday).ToString(cnstDecimals) + vbCrLf + cnstField4Cosm + (fElectraToday - P1Historic.ElectraToday).ToString(cnstDecimals) + vbCrLf)
                        strContent.Append(cnstField5Cosm + p1Now.ConsumedElectraDay.ToString(cnstDecimals) + vbCrLf + cnstField6Cosm + p1Now.ConsumedElectraNight.ToString(cnstDecimals) + vbCrLf)
                        strContent.Append(cnstField7Cosm + p1Now.SolarDeliveryDay.ToString(cnstDecimals) + vbCrLf + cnstField8Cosm + p1Now.SolarDeliveryNight.ToString(cnstDecimals) + vbCrLf)

                        strContent.Append(cnstField9Cosm + p1Now.ConsumedGas.ToString(cnstDecimals) + vbCrLf)
                        strContent.Append(cnstField10Cosm + (fSolarToday - P1Historic.SolarToday).ToString(cnstDecimals))


                        strContent.Append(vbCrLf + cnstField11Cosm + soPulseMeter.intWattNow.ToString + vbCrLf)
                        ' Pulse count times 0.0005 gives kWh from the pulse meter: 3000 pulses
                        ' give "1.50".
                        strContent.Append(cnstField12Cosm + (soPulseMeter.intPulseCount * cnstPulsesToWatt).ToString(cnstDecimals))

                        ' Connect throws if the host cannot be reached; the Using block closes the
                        ' socket whether or not the send succeeds.
                        Using sktClient As Socket = Connect(cnstHOSTCosm)
                        SendRequestToCosm(sktClient, cnstApiKeyCosm, cnstFeedIdCosm, strContent.ToString())
                        sktClient.Close()
                        End Using
                        Exit Select
                    Case eDataServer.ThingSpeak
                        eNextServer = eDataServer.PVoutput
                        'Wait for results
                        Debug.Print(" Write to ThingSpeak ")
                        ' Form-encoded fields: 1 and 2 are present solar and consumed power in
                        ' watts, 3 and 4 running totals, 5 to 7 today's deltas, 8 the gas meter
                        ' total.
                        strContent.Append("field1=" + (p1Now.CurrentSolarDeliver * 1000).ToString + "&field2=" + (p1Now.CurrentConsumingElectra * 1000).ToString)
                        strContent.Append("&field3=" + fSolarToday.ToString(cnstDecimals) + "&field4=" + fElectraToday.ToString(cnstDecimals))
                        strContent.Append("&field5=" + (fSolarToday - P1Historic.SolarToday).ToString(cnstDecimals))
                        strContent.Append("&field6=" + (fElectraToday - P1Historic.ElectraToday).ToString(cnstDecimals) + "&field7=" + (p1Now.ConsumedGas - P1Historic.GasToday).ToString(cnstDecimals))
                        strContent.Append("&field8=" + p1Now.ConsumedGas.ToString(cnstDecimals))


                        ' Header lines end with a bare line feed; the Content-Length line is added
                        ' at the send because it depends on the finished body length.
                        Dim strRequest As String = "POST /update HTTP/1.1" + vbLf + "Host: api.thingspeak.com" + vbLf + "Connection: close" + vbLf + "X-THINGSPEAKAPIKEY: " + cnstApiKeyThingSpeak + vbLf + "Content-Type: application/x-www-form-urlencoded" + vbLf
                        Using sktClient As Socket = Connect(cnstHostThingSpeak)
                        SendRequestToThingSpeak(sktClient, strRequest + "Content-Length: " + strContent.Length.ToString + vbLf + vbLf + strContent.ToString())
                        sktClient.Close()
                        End Using
                        Exit Select


                    ' PVoutput is sent as a GET with all values in the query string, so no body is
                    ' built.
                    Case eDataServer.PVoutput
                        'write PVoutput
                        eNextServer = eDataServer.Cosm
                        strContent.Clear()
                        ' Date and time come from the local clock that was set from NTP at
                        ' start-up.
                        strContent.Append("GET /service/r2/addstatus.jsp?key=" + cnstApiPVoutput + "&sid=" + cnstSIDPVoutput + "&d=" + DateTime.Now.ToString("yyyyMMdd"))
                        ' v1 is energy in watt-hours from the pulse count: 3000 pulses times
                        ' 0.0005 times 1000 gives 1500; v2 below is the present pulse-meter
                        ' wattage.
                        strContent.Append("&t=" + DateTime.Now.ToString("HH:mm") + "&v1=" + CInt(soPulseMeter.intPulseCount * 0.0005 * 1000).ToString)
                        strContent.Append("&v2=" + soPulseMeter.intWattNow.ToString())
                        Debug.Print("Write to PVoutput KHH: " + CInt(soPulseMeter.intPulseCount * 0.0005 * 1000).ToString)
                        'Wait for results
                        Using sktClient As Socket = Connect(cnstHostPVoutput)

                        SendRequestToPVoutput(sktClient, strContent.ToString(), cnstHostPVoutput)
                        sktClient.Close()
                        End Using
                        Exit Select
                End Select

            Catch ex As Exception
                Debug.Print("Error Writing To DataServer : " + ex.Message.ToString())
            End Try

        End Sub

        ''' <summary>
        ''' Sends the Cosm request in three writes: request line, headers carrying the CSV body
        ''' length, then the body; the feed id forms the URL path.
        ''' </summary>
        Private Sub SendRequestToCosm(ByVal s As Socket, ByVal apiKey As String, ByVal feedId As String, ByVal content As String)
            s.Send(System.Text.Encoding.UTF8.GetBytes("PUT /v2/feeds/" + feedId + ".csv HTTP/1.1" + vbCrLf))

            s.Send(Text.Encoding.UTF8.GetBytes("Host: api.pachube.com" + vbCrLf + "X-PachubeApiKey: " + apiKey + vbCrLf + "Content-Type: text/csv" + vbCrLf + "Content-Length: " + content.Length.ToString + vbCrLf + vbCrLf))
            s.Send(System.Text.Encoding.UTF8.GetBytes(content))
        End Sub
        ''' <summary>
        ''' The caller has already built the whole request, headers and body; this only encodes and
        ''' writes it.
        ''' </summary>
        Private Sub SendRequestToThingSpeak(ByVal s As Socket, ByVal request As String)
            s.Send(System.Text.Encoding.UTF8.GetBytes(request), request.Length, SocketFlags.None)
        End Sub
        Private Sub SendRequestToPVoutput(ByVal s As Socket, ByVal strContent As String, ByVal strHost As String)
            ' Completes the caller's "GET path?query" with the protocol version and Host header;
            ' the empty line ends the request.
            Dim strRequest As String = strContent + " HTTP/1.1" + vbCrLf + "Host: " + strHost + vbCrLf + vbCrLf
            s.Send(System.Text.Encoding.UTF8.GetBytes(strRequest), strRequest.Length, SocketFlags.None)
        End Sub

        ''' <summary>
        ''' Opens a TCP connection to port 80 of the host's first resolved address and hands the
        ''' caller an open socket it must close.
        ''' </summary>
        Private Function Connect(ByVal host As String) As Socket
            Dim client As Socket = Nothing
            Dim ep As IPEndPoint = New IPEndPoint(Dns.GetHostEntry(host).AddressList(0), cnstDataServerPort)
            client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                client.Connect(ep)
            Catch ex As Exception
                client.Close()
                ' On a failed connect the socket is closed before the exception is passed on, so
                ' callers get either a connected socket or an exception.
                Throw
            End Try
            ' Disables Nagle buffering so the small request writes go out immediately.
            client.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, True)
            Return client
        End Function

        ''' <summary>
        ''' Extracts meter values from the raw telegram text by searching for each marker and
        ''' reading the value that follows it, then updates the day baselines and the decode time.
        ''' </summary>
        Private Sub DecodeTelegram(ByVal strTelegram As String)


            Dim strLookingFor() As String
            ' DSMR V2.2
            'Klantnr T1 "1.8.1" Aangesloten op hoog tarief 
            'Klantnr T2 "1.8.2" Aangesloten op laag tarief
            'Geleverde Solar Hoog tarief "2.8.1"
            'Geleverde Solar Laag tarief "2.8.2"
            'Actuele levering Solar eindgebruiker "2.7.0"
            'Actuele afname Electra eindgebruiker "1.7.0"
            'Gasstand "6.14.0"  
            'IF status != 0 Gas Display bv.    123.33  OR  000.00 m3 
            'DSMR V3 Smart dus extra pulsmeter voor Gas  "0-1:24.2.1(5)(m3)" 
            Dim strValue As String = ""
            Dim i As Integer = 0
            ' Indexed by the eP1 value in the loop below, so the order of these markers must match
            ' the order of the eP1 members from ConsumedElectraNight to ConsumedGas.
            strLookingFor = New String() {":1.8.1(", ":1.8.2(", ":2.8.1(", ":2.8.2(", ":2.7.0(", ":1.7.0(", "6.14.0(", ")(m3)"}
            ' Starting one below today's day number makes the first decode after start-up differ
            ' and capture the baselines at once; on the first of a month it is 0, which still
            ' differs.
            Static intPreviousTelegramDay As Integer = DateTime.Now.Day - 1
            Try
                For eLookFor As eP1 = eP1.ConsumedElectraNight To eP1.ConsumedGas  'Loop voor ieder enum element

                    ' Only the first occurrence of each marker counts; when a marker is absent the
                    ' field keeps its previous value.
                    i = strTelegram.IndexOf(strLookingFor(eLookFor))
                    If i <> -1 Then
                        ' strValue is everything after the marker, so the searches below start at
                        ' the value itself.
                        strValue = strTelegram.Substring(i + strLookingFor(eLookFor).Length)


                        Select Case eLookFor
                            Case eP1.ConsumedGas
                                ' The gas reading sits in the next parenthesised group after the
                                ' marker: remaining text "\r\n(00123.456)" gives "00123.456".
                                i = strValue.IndexOf("(") 'find start of Value
                                If i <> -1 Then
                                    strValue = strValue.Substring(i + "(".Length)
                                Else
                                    Exit Select
                                End If

                                i = strValue.IndexOf(")")
                                If i <> -1 Then
                                    ' The string is converted to the numeric field implicitly;
                                    ' text that is not a number throws, which ends the loop for
                                    ' the remaining markers and skips the baseline and timestamp
                                    ' updates for this telegram.
                                    p1Now.ConsumedGas = strValue.Substring(0, i)
                                End If
                                Exit Select



                            ' Tariff indicator: a value of 1 means the night (low) tariff and any
                            ' other number day, so "0002)" yields Day.
                            Case eP1.CurrentElectraRate
                                i = strValue.IndexOf(")")
                                If (i = -1) Then
                                    Exit Select
                                End If
                                p1Now.ElectraRate = If((CInt(strValue.Substring(0, i)) = 1), ElectraRate.Night, ElectraRate.Day)
                                Exit Select
                            Case eP1.CurrentConsumingElectra, eP1.CurrentSolarDeliver
                                ' Power values end in "*kW)": "0000.35*kW)" leaves "0000.35";
                                ' searching a lowercased copy matches either case, and the "*kWh)"
                                ' totals never match this pattern.
                                i = strValue.ToLower().IndexOf("*kw)") 'Find value in [kW]'
                                If i <> -1 Then
                                    strValue = strValue.Substring(0, i)
                                    Select Case eLookFor
                                        Case eP1.CurrentSolarDeliver
                                            p1Now.CurrentSolarDeliver = strValue
                                        Case eP1.CurrentConsumingElectra
                                            p1Now.CurrentConsumingElectra = strValue
                                    End Select
                                End If
                                Exit Select
                            Case Else
                                ' Totals end in "*kWh)": "00123.456*kWh)" leaves "00123.456".
                                i = strValue.ToLower().IndexOf("*kwh)") 'Find value in [kWh]'
                                If i <> -1 Then
                                    strValue = strValue.Substring(0, i)

                                    Select Case eLookFor
                                        Case eP1.ConsumedElectraNight
                                            p1Now.ConsumedElectraNight = strValue


                                        Case eP1.ConsumedElectraDay
                                            p1Now.ConsumedElectraDay = strValue

                                        Case eP1.SolarDeliveredNight
                                            p1Now.SolarDeliveryNight = strValue

                                        Case eP1.SolarDeliveredDay
                                            p1Now.SolarDeliveryDay = strValue


                                    End Select
                                End If
                        End Select
                    End If
                Next


                ' Check each day if day has changed. When changed keep the meter readings as start of the day
                If (intPreviousTelegramDay <> DateTime.Now.Day) Then
                    ' Baselines come from the telegram just decoded, so the first telegram handled
                    ' on a new day is the start of that day's counts.
                    intPreviousTelegramDay = DateTime.Now.Day
                    P1Historic.SolarToday = p1Now.SolarDeliveryDay + p1Now.SolarDeliveryNight
                    P1Historic.ElectraToday = p1Now.ConsumedElectraDay + p1Now.ConsumedElectraNight
                    P1Historic.GasToday = p1Now.ConsumedGas

                End If
                ' Set on every decode that gets this far even if no marker matched, so it records
                ' when decoding ran rather than when the meter last sent.
                p1Now.LastTimeReceivedTelegram = DateTime.Now
                DispVars()
            Catch ex As Exception
                Debug.Print("Error Decoding Telegram : " + ex.Message.ToString())
            End Try


        End Sub
        ''' <summary>
        ''' Prints each decoded value to the debug output after a decode.
        ''' </summary>
        Private Sub DispVars()
            Debug.Print(p1Now.LastTimeReceivedTelegram.ToString())
            Debug.Print(p1Now.ConsumedElectraNight.ToString())
            Debug.Print(p1Now.ConsumedElectraDay.ToString())
            Debug.Print(p1Now.ConsumedGas.ToString())
            Debug.Print(p1Now.SolarDeliveryDay.ToString())
            Debug.Print(p1Now.SolarDeliveryNight.ToString())
            Debug.Print(If((p1Now.ElectraRate = ElectraRate.Night), "Night (Low)", "Day (High)"))
            Debug.Print(p1Now.CurrentSolarDeliver.ToString())
            Debug.Print(p1Now.CurrentConsumingElectra.ToString())
        End Sub

        ''' <summary>
        ''' Serves commands over HTTP on its own thread; the command is the first path segment,
        ''' optionally followed by a colon and an argument, as in "/download:logs/day.txt".
        ''' </summary>
        Public Class WebServer
            Private serverThread As Thread = Nothing

            Public Sub New()
                ' The thread is created here but only runs once Start is called from Main.
                serverThread = New Thread(New ThreadStart(AddressOf StartServer))
                serverThread.Priority = ThreadPriority.BelowNormal
            End Sub

            Public Sub Start()
                serverThread.Start()
            End Sub

            ''' <summary>
            ''' Prints local addresses, then accepts one connection at a time with a backlog of one;
            ''' each request is read once, answered and the socket closed by the Using block.
            ''' </summary>
            Private Sub StartServer()
                ListIP(cnstServerPort)
                Using sktListener As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Dim hostEndPoint As New IPEndPoint(IPAddress.Any, cnstServerPort)
                    sktListener.Bind(hostEndPoint)
                    sktListener.Listen(1)

                    While (True)
                        Try
                            Using client As Socket = sktListener.Accept()
                                ' Waits up to 50 ms (50000 microseconds) for data; a connection
                                ' that sends nothing in that time is closed without a reply, and
                                ' the buffer then holds only the bytes already available.
                                If client.Poll(50000, SelectMode.SelectRead) Then

                                    'check is there is data to read and keep
                                    Dim buffer As Byte() = New [Byte](client.Available - 1) {}

                                    'read if their is data to read from the socket and it is space available
                                    If client.Receive(buffer) > 0 Then

                                        ' create the sting from bytes read into the buffer
                                        Dim msg As String = New [String](System.Text.UTF8Encoding.UTF8.GetChars(buffer))

                                        'get a response to send to the caller
                                        Dim response As String = ServerRequest(msg, client)

                                        'send a response to the client
                                        If response IsNot Nothing Then
                                            ' A Nothing response means the command either wrote
                                            ' its own reply on the socket (directory, download) or
                                            ' had nothing to say.
                                            client.Send(System.Text.Encoding.UTF8.GetBytes(response), 0, response.Length, SocketFlags.None)
                                        End If
                                    End If
                                End If
                            End Using
                        Catch ex As Exception
                            Debug.Print(ex.Message.ToString())
                        End Try
                    End While
                End Using
            End Sub
            ''' <summary>
            ''' Parses the request line into a command and argument and returns the reply text, or
            ''' Nothing when the command sends its own output or is not recognised.
            ''' </summary>
            Private Function ServerRequest(ByVal strRequest As String, ByVal sktServer As Socket) As String
                Dim Handler As [String] = ""
                Dim i As Integer

                If (strRequest.Length > 5) Then
                    ' Skips the five characters "GET /"; the rest is lowercased so commands and
                    ' file names match case-insensitively.
                    Handler = strRequest.Substring(5, strRequest.Length - 5).ToLower()
                Else
                    Return Nothing
                End If
                i = Handler.IndexOf("http/1")

                If (i = -1) Then
                    Return Nothing
                End If

                ' Cuts before the space that precedes "http/1": "GET /test HTTP/1.1" becomes "test
                ' http/1.1", "http/1" is found at 5, and Substring(0, 4) gives "test".
                Handler = Handler.Substring(0, i - 1)

                ' "download:logs/day.txt" splits into the command "download" and the argument
                ' "logs/day.txt"; further colons produce extra parts.
                Dim arrHandler() As String = Handler.Split(New [Char]() {":"c})
                Debug.Print("Command received:" + arrHandler(0))
                ' Static, so the pass window and its IP address persist across requests; before
                ' any password is given the default value lies in the past and delete is refused.
                Static dtPassUntil As DateTime
                Static strPassedAddress As String = ""
                Dim strClientAddress As String = CType(sktServer.RemoteEndPoint, IPEndPoint).Address.ToString()
                ' Any command not listed falls through and returns Nothing, so the client gets no
                ' reply.
                Select Case arrHandler(0)
                    Case cnstPasswordForWebServer
                        dtPassUntil = DateTime.Now.AddMinutes(5)
                        strPassedAddress = strClientAddress
                        Return "<html><body> Pass correct, 5 minutes remaining </body></hmtl>"
                    Case "telegram"
                        Dim arrTelgram As String()
                        SyncLock sbTelegram
                            ' Splits the telegram at its line breaks so each line is shown after
                            ' its own "<br />".
                            arrTelgram = sbTelegram.ToString().Split(New [Char]() {vbCrLf})
                        End SyncLock
                        Dim strTLG As String = ""
                        For i = 0 To arrTelgram.Length - 1
                            strTLG = strTLG + "<br />" + arrTelgram(i)
                        Next


                        Return "<html><body> Command Telegram: " + DateTime.Now.ToString() + " <br />  <br /> " + strTLG + " </body></hmtl>"
                    Case "email"

                        Return "<html><body> Email send </body></hmtl>"
                    Case "test"

                        Return "<html><body> Command TEST <br /> LastTimeReceivedTelegram: " + p1Now.LastTimeReceivedTelegram.ToString() + "<br /> ConsumedElectraNight: " + p1Now.ConsumedElectraNight.ToString(cnstDecimals) + "<br /> ConsumedElectraDay: " + p1Now.ConsumedElectraDay.ToString(cnstDecimals) + "<br /> ConsumedGas: " + p1Now.ConsumedGas.ToString(cnstDecimals) + "<br /> SolarDeliveryDay: " + p1Now.SolarDeliveryDay.ToString(cnstDecimals) + "<br /> SolarDeliveryNight: " + p1Now.SolarDeliveryNight.ToString(cnstDecimals) + "<br /> ElectraRate: " + (If((p1Now.ElectraRate = ElectraRate.Night), "Night (Low)", "Day (High)")).ToString() + "<br /> CurrentSolarDeliver: " + p1Now.CurrentSolarDeliver.ToString(cnstDecimals) + "<br /> CurrentConsumingElectra: " + p1Now.CurrentConsumingElectra.ToString(cnstDecimals) + " </body></hmtl>"

                    Case "googlegauge_w_kw_temp"
                        Dim strConsumedElectraToday As String = (p1Now.ConsumedElectraDay + p1Now.ConsumedElectraNight).ToString(cnstDecimals)
                        Dim strSolarDelivereToday As String = (p1Now.SolarDeliveryDay + p1Now.SolarDeliveryNight).ToString(cnstDecimals)
                        Dim strConsumedGas As String = (p1Now.ConsumedGas).ToString(cnstDecimals)

                        ' Unlike the HTML replies, this one carries its own status line and JSON
                        ' content type; field1 is total consumed electricity, field2 total solar
                        ' delivery, field4 the gas meter total.
                        Return "HTTP/1.0 200 OK" + vbCrLf + ("Content-Type: application/json") + vbCrLf + vbCrLf + "{""field1"":""" + strConsumedElectraToday + """,""field2"":""" + strSolarDelivereToday + """,""field4"":""" + strConsumedGas + """}" + vbCrLf


                    Case "delete"
                        ' Deletion is allowed only within five minutes of a correct password and
                        ' only from the same IP address that gave it.
                        If DateTime.Now > dtPassUntil OrElse strClientAddress <> strPassedAddress Then
                            Return "<html><body> Pass Needed </body></hmtl>"
                        End If
                        If (arrHandler.Length <> 2) Then
                            Return Nothing
                        End If
                        ' The argument gets "\" separators and is placed under \sd\; Nothing means
                        ' it contained a ".." segment.
                        Dim strFN As String = MapToSDcard(ReplaceS(arrHandler(1)))
                        If (strFN Is Nothing) Then
                            Return Nothing
                        End If
                        If (System.IO.File.Exists(strFN)) Then
                            System.IO.File.Delete(strFN)
                            Return "<html><body> File Delete: " + strFN + "</body></hmtl>"
                        End If

                    Case "directory"
                        Try
                            ' Lists every file under \SD\ recursively, writing names straight to
                            ' the socket; the command then returns Nothing.
                            For Each dir As String In New String() {"\SD\"}
                                If System.IO.Directory.Exists(dir) Then
                                    ProcessDirectory(dir, sktServer)
                                End If
                            Next

                        Catch ex As Exception
                        End Try
                    Case "download"
                        If (arrHandler.Length <> 2) Then
                            Return Nothing
                        End If
                        Try
                            Dim strFN As String = MapToSDcard(ReplaceS(arrHandler(1)))

                            If (strFN IsNot Nothing) AndAlso (File.Exists(strFN)) Then
                                Using _File As New FileStream(strFN, FileMode.Open, FileAccess.Read)
                                    ' Content-Length comes from the file length so the client
                                    ' knows the size before the chunks follow.
                                    Dim strResponseHeader As String = "HTTP/1.0 200 OK" + vbCrLf + ("Content-Type: text/plain") + vbCrLf + "Content-Disposition: attachment; filename=" + strFN + vbCrLf + ("Content-Length: " + _File.Length.ToString()) + vbCrLf + "Connection: close" + vbCrLf + vbCrLf
                                    sktServer.Send(System.Text.Encoding.UTF8.GetBytes(strResponseHeader), strResponseHeader.Length, SocketFlags.None)
                                    ' Reads and sends the file in 1024-byte pieces until Read
                                    ' returns 0 at the end of the file.
                                    Dim [buffer]() As Byte = New Byte(1023) {}
                                    Dim count As Integer = 0
                                    While True
                                        count = _File.Read([buffer], 0, [buffer].Length)
                                        If count = 0 Then
                                            Exit While
                                        End If
                                        sktServer.Send([buffer], count, SocketFlags.None)
                                    End While
                                End Using
                            End If
                        Catch ex As Exception
                        End Try
                    ' "netduino:reboot" restarts the board at once; the argument has already been
                    ' lowercased.
                    Case "netduino"
                        If (arrHandler(1) = "reboot") Then
                            PowerState.RebootDevice(False)
                        End If

                End Select

                Return Nothing
            End Function

            ''' <summary>
            ''' Puts a relative or absolute path under the \sd\ root: "log.txt" and "sd\log.txt"
            ''' both become "\sd\log.txt", "\log.txt" becomes "\sd\log.txt", and "\sd\log.txt" is
            ''' kept; any path with a ".." segment yields Nothing.
            ''' </summary>
            Private Function MapToSDcard(ByVal strFN As String) As String
                If (strFN.IndexOf("\") <> 0) Then
                    If (strFN.IndexOf("sd\") = 0) Then
                        strFN = "\" + strFN
                    Else
                        strFN = "\sd\" + strFN
                    End If
                Else
                    If (strFN.IndexOf("\sd\") <> 0) Then
                        strFN = "\sd" + strFN
                    End If
                End If
                For Each strPart As String In strFN.Split(New [Char]() {"\"c})
                    If (strPart.Trim() = "..") Then
                        Return Nothing
                    End If
                Next
                Return strFN
            End Function

            ''' <summary>
            ''' Converts "/" separators from the URL into "\" one character at a time:
            ''' "logs/day.txt" becomes "logs\day.txt".
            ''' </summary>
            Private Function ReplaceS(ByVal strFilename As String) As String
                Dim strResult As String = ""
                For iChar As Integer = 0 To strFilename.Length - 1

                    If (strFilename.Substring(iChar, 1) = "/") Then
                        strResult = strResult + "\"
                    Else
                        strResult = strResult + strFilename.Substring(iChar, 1)
                    End If
                Next
                Return strResult
            End Function

            ''' <summary>
            ''' Sends each file name followed by "&lt;br /&gt;", then recurses into every
            ''' subdirectory, so the listing is depth-first.
            ''' </summary>
            Private Sub ProcessDirectory(ByVal strTargetDirectory As String, ByVal Server As Socket)

                Dim fileEntries As String() = Directory.GetFiles(strTargetDirectory)
                For Each fileName As String In fileEntries
                    ' The byte count adds 6 for the length of "<br />".
                    Server.Send(System.Text.Encoding.UTF8.GetBytes(fileName + "<br />"), fileName.Length + 6, SocketFlags.None)

                Next

                Dim subdirectoryEntries As String() = Directory.GetDirectories(strTargetDirectory)
                For Each subdirectory As String In subdirectoryEntries
                    ProcessDirectory(subdirectory, Server)
                Next
            End Sub

            ''' <summary>
            ''' Prints each network interface's address and mask, with the server port, to the debug
            ''' output.
            ''' </summary>
            Private Sub ListIP(ByVal port As Integer)
                Dim AllIP As NetworkInformation.NetworkInterface() = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                For Each DetectedIP In AllIP
                    Debug.Print("LOCAL IP:  " + DetectedIP.IPAddress + " -Port- " + port.ToString() + "   -SubMask- " + DetectedIP.SubnetMask)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' Obtains the current local time from an NTP server.
        ''' </summary>
        Public Class SetNetduinoTime
            ''' <summary>
            ''' Tries each server in the list in turn and returns the first answer; when all five
            ''' fail it returns a fixed time instead of throwing.
            ''' </summary>
            Public Shared Function NTPTimeInArray() As DateTime
                Dim strTimeServer() As String = {"nist1-ny.ustiming.org", "nist.time.nosc.us", "time-a.nist.gov", "nist1-ny.ustiming.org", "nist.time.nosc.us"}
                Dim i As Int16 = 0
                While i <= 4

                    Try
                        Return NTPTime(strTimeServer(i))
                    Catch ex As Exception
                        Debug.Print("Time server is not available, so go to next server")
                    End Try

                    i += 1
                End While
                Return New DateTime(1985, 5, 12, 9, 1, 10)

            End Function

            ''' <summary>
            ''' Sends one 48-byte request over UDP port 123, reads the transmit timestamp from the
            ''' reply, and converts it from UTC to local time with a one- or two-hour offset.
            ''' </summary>
            Private Shared Function NTPTime(ByVal TimeServer As String) As DateTime
                'Create a new IPEndPoint object with the host name and port number 123(which is used by time servers)
                Dim epTimeServer As New System.Net.IPEndPoint(System.Net.Dns.GetHostEntry(TimeServer).AddressList(0), 123)
                ' After the conversion below, Secs holds milliseconds since the NTP epoch of 1900.
                Dim Secs As Long
                Dim SubSecs As Long
                'Create a new socket
                Using sktTimeServer As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                With sktTimeServer
                    'Create a data array to hold the data sent by the time server
                    Dim NTPData As Byte() = New Byte(47) {}
                    'Clear the array so that it contains only zeros
                    Array.Clear(NTPData, 0, 48)
                    'The first byte is 27 – which is binary 00 011 011 which makes the Leap Indicator bits 00 (no warning), the Version Number bits 011 (Version 3) and Mode bits 011 (Client)
                    NTPData(0) = 27
                    .SendTimeout = 5000
                    .ReceiveTimeout = 5000
                    'Send the data to the time server
                    .SendTo(NTPData, epTimeServer)
                    'Receive the data from the time server
                    .Receive(NTPData)
                    'Define the Index variable which will be used to index the data read
                    Dim Index As Byte = 40
                    Secs = 0
                    SubSecs = 0
                    'Read the seconds by shifting and combining the four bytes
                    For i As Short = 0 To 3
                        ' Bytes 40 to 43 are the big-endian seconds since 1900, shifted in most
                        ' significant byte first.
                        Secs = (Secs << 8) Or NTPData(Index + i)
                    Next
                    'Read the sub-seconds by shifting and combining the four bytes
                    For i As Short = 4 To 7
                        ' Bytes 44 to 47 are the fraction of a second in units of 1/2^32; a
                        ' fraction of 2^31 adds 500 ms.
                        SubSecs = (SubSecs << 8) Or NTPData(Index + i)
                    Next
                    'Convert seconds into milliseconds by multipling by 1000 and then add the subseconds converted into milliseconds
                    Secs = Secs * 1000 + SubSecs * 1000 / (2 ^ 32)
                    'Close the socket connection
                    .Close()
                End With
                End Using
                ' Adds one hour from November to February and two from April to September; March
                ' and October switch on their last Sunday at 01:00 UTC.
                With New DateTime(1900, 1, 1) + TimeSpan.FromTicks(Secs * TimeSpan.TicksPerMillisecond)
                    If (.Month < 3) OrElse (.Month > 10) Then
                        Return .AddHours(1)
                    ElseIf (.Month > 3) AndAlso (.Month < 10) Then
                        Return .AddHours(2)
                    ElseIf .Month = 3 Then
                        ' Day minus DayOfWeek is the day of the latest Sunday on or before today;
                        ' it reaches 25 only once the month's last Sunday has come. Day 28 on a
                        ' Thursday (4) gives 24, still before the change; day 31 on a Sunday gives
                        ' 31.
                        If .Day - .DayOfWeek < 25 Then
                            Return .AddHours(1)
                        Else
                            ' On the last Sunday itself, times before 01:00 UTC keep the old
                            ' offset.
                            If (.DayOfWeek = 0) AndAlso (.Hour < 1) Then
                                Return .AddHours(1)
                            Else
                                Return .AddHours(2)
                            End If
                        End If
                    Else
                        If .Day - .DayOfWeek < 25 Then
                            Return .AddHours(2)
                        Else
                            If (.DayOfWeek = 0) AndAlso (.Hour < 1) Then
                                Return .AddHours(2)
                            Else
                                Return .AddHours(1)
                            End If
                        End If
                    End If
                End With
            End Function
        End Class

        ''' <summary>
        ''' Reads P1 telegrams from the serial port on a lowest-priority thread and publishes each
        ''' complete one to sbTelegram.
        ''' </summary>
        Public Class ReadSerialP1poort
            Private readerThread As Thread = Nothing

            Public Sub New()
                readerThread = New Thread(New ThreadStart(AddressOf StartReadP1poort))
                readerThread.Priority = ThreadPriority.Lowest
            End Sub

            Public Sub Start()
                readerThread.Start()
            End Sub

            ''' <summary>
            ''' Loops forever: when bytes are waiting it collects characters up to the "!" that ends
            ''' a telegram, or 600 characters, and publishes only text that reached the "!".
            ''' </summary>
            Private Sub StartReadP1poort()
                'Note: configure priority of  each loop under every other processes..

                Dim sbRawData As New StringBuilder()

                Dim bytRawData As Integer = 0
                ' P1 port settings: COM2 at 9600 baud, 7 data bits, even parity, one stop bit.
                Dim sp As SerialPort = New SerialPort("COM2", 9600, Parity.Even, 7, StopBits.One)

                sp.Open()

                While (True)
                    Try

                        If ((sp.BytesToRead > 0)) Then
                            sbRawData.Clear()
                            ' Stops after "!" or at 600 characters; text collected without
                            ' reaching "!" is not published.
                            While ((sp.CanRead() AndAlso bytRawData <> Asc("!") AndAlso sbRawData.Length < 600))
                                bytRawData = sp.ReadByte

                                sbRawData.Append(ChrW(bytRawData))


                            End While
                            sp.Flush()

                            If (bytRawData = Asc("!")) Then
                                SyncLock sbTelegram
                                    sbTelegram.Clear()
                                    sbTelegram.Append(sbRawData.ToString())
                                End SyncLock
                                ' Reset so the next collection loop does not stop at once on the
                                ' old "!".
                                bytRawData = 0
                                ' Sleeps eight seconds after a complete telegram before looking at
                                ' the port again.
                                Thread.Sleep(8000) 'Wait for rest of data
                                Debug.Print("telegram Received: " + DateTime.Now.ToString())
                            End If

                            Debug.Print("telegram: Lenght: " + sbTelegram.Length.ToString() + "  Date:  " + DateTime.Now.ToString() + sbTelegram.ToString)
                        End If

                    Catch ex As Exception
                        Debug.Print("Error In Reading Telegram : " + ex.Message.ToString())
                    End Try
                End While

            End Sub
        End Class


    End Module
End Namespace
