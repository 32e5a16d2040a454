#Region "References"
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware
Imports Microsoft.SPOT.Net.NetworkInformation
Imports SecretLabs.NETMF.Hardware.NetduinoPlus

#End Region

''' <summary>
''' Reads electricity and gas meter telegrams from a serial port, decodes them into current
''' readings, logs them to the SD card and uploads them to ThingSpeak or Cosm, and serves them
''' through a small TCP command server. The ReadSerialP1poort thread replaces the shared sbTelegram
''' text with each complete telegram. Every 30 seconds Main decodes that text into p1Now while
''' holding the same lock, then sends one upload, alternating services from pass to pass. WebServer
''' runs on its own thread and reads p1Now, sbTelegram and the SD card on request. The clock is set
''' from NTP before the loop starts, because day changes, log file names and row times all come from
''' DateTime.Now, and daily figures are meter totals minus the P1Historic baseline taken at the
''' first decode of each day.
''' </summary>
Public Module MainClassReadoutP1Poort

#Region "Properties"
    ''' <summary>
    ''' Port the command server listens on; outgoing uploads use cnstDataServerPort instead.
    ''' </summary>
    Private Const cnstServerPort As Integer = 61234
    Private Const cnstDataServerPort As Integer = 80
    ''' <summary>
    ''' Compared with the first ':'-separated part of the request target after the target is
    ''' lowercased, so only a lowercase value can ever match.
    ''' </summary>
    Private Const cnstPasswordForWebServer As String = "your_password_here"

    ''' <summary>
    ''' Checked once per Main pass, so the real spacing between SD writes is this interval plus up
    ''' to one 30-second sleep.
    ''' </summary>
    Private Const cnstWriteToSDcardIntervalInMinutes As Integer = 30
    ''' <summary>
    ''' Main sleeps this long between passes and each pass uploads to one service only, so each of
    ''' the two services gets an update about once a minute.
    ''' </summary>
    Private Const cnstSendToLoggingServersIntervalInMilliSeconds As Integer = 30000

    'ThingSpeak.net API key :   field1=Solar levering Nu, field2=Verbruik Nu, field3=Zon Totaal, field4= Verbruik Totaal, field5 = Zon Vandaag, 
    '                           field 6 = Verbruk Vandaag, field7= Gas Vandaag, field8 = Gas Tot , 
    Private Const cnstApiKeyThingSpeak As String = "YOUR_THINGSPEAK_API_KEY"
    Private Const cnstHostThingSpeak As String = "api.thingspeak.com"

    'Cosm volgorde : ElectraConsumedNow,SolarDeliverNow,GasConsumedToday,ElectraConsumedToday,EnergieConsumedHighTarif,EnergieConsumedLowTarif, SolarDeliverHighTarif,SolarDeliverLowTarif, GasConsumedTotal
    Private Const cnstApiKeyCosm As String = "YOUR_COSM_API_KEY"
    Private Const cnstFeedIdCosm As String = "YOUR_COSM_FEED_ID"
    Private Const cnstHOSTCosm As String = "api.pachube.com"
    ''' <summary>
    ''' Each Cosm field name ends in a comma so that it joins directly to its value, forming one
    ''' "name,value" CSV line.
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

    ''' <summary>
    ''' Text of the latest complete telegram; written by the serial thread and read by Main and the
    ''' web server, always under SyncLock on this object.
    ''' </summary>
    Private sbTelegram As New StringBuilder
    Private Server As New WebServer()
    Private ReadSerialPoortP1 As New ReadSerialP1poort
    ''' <summary>
    ''' Day baselines, captured from the meter totals at the first decode of each day and subtracted
    ''' to give the "today" values.
    ''' </summary>
    Private P1Historic As P1Historic
    ''' <summary>
    ''' Decoded readings, filled by DecodeTelegram on Main's thread and read without a lock by the
    ''' upload, SD and web code.
    ''' </summary>
    Public p1Now As New P1DecodedTelegramInStructureVars

#End Region

#Region "Main() "
    ''' <summary>
    ''' Waits 5 s, sets the clock, starts the serial and web threads, then loops forever: SD write
    ''' when due, sleep, decode the latest telegram, upload.
    ''' </summary>
    Sub Main()
        Dim dtNextWriteToSDcard As DateTime
        ' On-board LED, lit for the duration of each decode-and-upload pass.
        Dim opLedWriteToSerial As New OutputPort(Pins.ONBOARD_LED, False)
        Thread.Sleep(5000)
        ' NTPTimeInArray returns local time (UTC plus 1 or 2 hours); if every server fails it
        ' returns a fixed fallback time and the program still runs.
        Utility.SetLocalTime(SetNetduinoTime.NTPTimeInArray) 'Set the System time
        Debug.Print("Current Date, Time from time server: " + System.DateTime.Now.ToString)
        dtNextWriteToSDcard = Date.Now.AddMinutes(cnstWriteToSDcardIntervalInMinutes)
        ' A failure starting either thread is swallowed, and the main loop runs on with whatever
        ' did start.
        Try
            ReadSerialPoortP1.Start()
            Server.Start()
        Catch ex As Exception
        End Try

        Do
            If System.DateTime.Now > dtNextWriteToSDcard Then
                WriteToSDcard()
                dtNextWriteToSDcard = Date.Now.AddMinutes(cnstWriteToSDcardIntervalInMinutes)
            End If
            ' The sleep comes before the decode, so the first upload happens about 30 s after the
            ' loop starts.
            System.Threading.Thread.Sleep(cnstSendToLoggingServersIntervalInMilliSeconds)

            'Update and send data to data servers
            opLedWriteToSerial.Write(True)
            ' Holding the lock while decoding stops the serial thread from clearing the buffer
            ' mid-parse; before any telegram arrives the text is empty, no marker matches, and
            ' p1Now keeps its defaults.
            SyncLock sbTelegram
                DecodeTelegram(sbTelegram.ToString())
            End SyncLock
            EnsembleDataAndSendToDataServers()
            opLedWriteToSerial.Write(False)
        Loop
    End Sub
#End Region

#Region "Send Data to Internet Data logging servers"
    ''' <summary>
    ''' Builds one upload from p1Now and P1Historic and sends it to a single service, flipping the
    ''' static destination so that calls alternate ThingSpeak, Cosm, ThingSpeak. The flip happens
    ''' before any network work, so a failed send is not retried on that service next time; every
    ''' exception is swallowed and the socket is closed in Finally.
    ''' </summary>
    Private Sub EnsembleDataAndSendToDataServers()
        Dim skt As Socket = Nothing
        Dim strHeader As String

        Dim SBPostData As New StringBuilder
        ' Meter totals summed over both tariffs; subtracting the day baseline turns them into
        ' today's figures.
        Dim fltSolarToday As Single = (p1Now.SolarDeliveryDay + p1Now.SolarDeliveryNight)
        Dim fltElectraToday As Single = (p1Now.ConsumedElectraDay + p1Now.ConsumedElectraNight)

        Static eDestination As eDataServer = eDataServer.ThingSpeak

        Try
            Select Case eDestination
                Case eDataServer.Cosm
                    'Data update, in CSV format, comma separated
                    'field1=ElectraConsumedNow, in Watt 
                    'field2=SolarDeliverNow, in Watt 
                    'field3=GasConsumedToday, in m3 
                    'field4=ElectraConsumedToday, in kWh 
                    'field5=EnergieConsumedHighTarif, in kWh 
                    'field6=EnergieConsumedLowTarif, in kWh 
                    'field7=SolarDeliverHighTarif, in kWh 
                    'field8=SolarDeliverLowTarif, in kWh 
                    'field9=GasConsumedTotal, in m3 
                    eDestination = eDataServer.ThingSpeak
                    Debug.Print(" Write to Cosm ")
                    SBPostData.Clear()
                    ' Current values arrive in kW and are multiplied by 1000 to send watts, e.g.
                    ' 0.45 kW gives "ElectraConsumedNow,450".
                    SBPostData.Append(cnstField1Cosm & (p1Now.CurrentConsumingElectra * 1000).ToString() & vbCrLf & (cnstField2Cosm & (p1Now.CurrentSolarDeliver * 1000)).ToString() & vbCrLf)
                    ' Today's gas is the meter total minus the baseline: 1234.5 − 1233.25 = 1.25
                    ' m3, sent as "GasConsumedToday,1.25".
                    SBPostData.Append(cnstField3Cosm & To2Decs((p1Now.ConsumedGas - P1Historic.GasToday).ToString()) & vbCrLf & cnstField4Cosm & To2Decs((fltElectraToday - P1Historic.ElectraToday).ToString()) & vbCrLf)
                    SBPostData.Append(cnstField5Cosm & To2Decs(p1Now.ConsumedElectraDay.ToString()) & vbCrLf & cnstField6Cosm & To2Decs(p1Now.ConsumedElectraNight.ToString()) & vbCrLf)
                    SBPostData.Append(cnstField7Cosm & To2Decs(p1Now.SolarDeliveryDay.ToString()) & vbCrLf & cnstField8Cosm & To2Decs(p1Now.SolarDeliveryNight.ToString()) & vbCrLf & cnstField9Cosm & To2Decs(p1Now.ConsumedGas.ToString()))

                    ' Connect throws if the name lookup or the connection fails; the Catch below
                    ' swallows it.
                    skt = Connect(cnstHOSTCosm)
                    SendRequestToCosm(skt, cnstApiKeyCosm, cnstFeedIdCosm, SBPostData.ToString)
                    skt.Close()

                Case eDataServer.ThingSpeak
                    eDestination = eDataServer.Cosm
                    Debug.Print(" Write to ThingSpeak ")
                    ' Form-encoded body with a different field order from Cosm: field1 is solar
                    ' watts and field2 is consumption watts.
                    SBPostData.Append("field1=" & (p1Now.CurrentSolarDeliver * 1000).ToString() & "&field2=" & (p1Now.CurrentConsumingElectra * 1000).ToString)
                    SBPostData.Append("&field3=" & To2Decs(fltSolarToday.ToString()) & "&field4=" & To2Decs(fltElectraToday.ToString()))
                    SBPostData.Append("&field5=" & To2Decs((fltSolarToday - P1Historic.SolarToday).ToString()))
                    SBPostData.Append("&field6=" & To2Decs((fltElectraToday - P1Historic.ElectraToday).ToString()) & "&field7=" & To2Decs((p1Now.ConsumedGas - P1Historic.GasToday).ToString()))
                    SBPostData.Append("&field8=" & To2Decs(p1Now.ConsumedGas.ToString()))

                    ' Header lines end in a bare LF; Content-Length is appended below from
                    ' SBPostData.Length, which equals the byte count only while the body stays
                    ' ASCII.
                    strHeader = "POST /update HTTP/1.1" & ControlChars.Lf & _
                                "Host: api.thingspeak.com" & ControlChars.Lf & _
                                "Connection: close" & vbLf & _
                                "X-THINGSPEAKAPIKEY: " & cnstApiKeyThingSpeak & ControlChars.Lf & _
                                "Content-Type: application/x-www-form-urlencoded" & vbLf

                    skt = Connect(cnstHostThingSpeak)
                    SendRequestToThingSpeak(skt, strHeader & _
                                            "Content-Length: " & (SBPostData.Length) & ControlChars.Lf & ControlChars.Lf & SBPostData.ToString)
                    skt.Close()

                ' No data is sent for this destination; the next call goes to Cosm.
                Case eDataServer.PVoutput
                    eDestination = eDataServer.Cosm
            End Select
        Catch ex As Exception
        Finally
            If skt IsNot Nothing Then skt.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Sends a Cosm CSV feed update as an HTTP PUT in three writes: request line, headers ending in
    ''' a blank line, then the CSV body. Content-Length counts characters, which matches the UTF-8
    ''' byte count only for ASCII text, and the response is never read.
    ''' </summary>
    Private Sub SendRequestToCosm(ByVal sktCosm As Socket, ByVal apiKey As String, ByVal feedId As String, ByVal content As String)


        sktCosm.Send(Encoding.UTF8.GetBytes("PUT /v2/feeds/" & feedId & ".csv HTTP/1.1" & ControlChars.CrLf))
        sktCosm.Send(Encoding.UTF8.GetBytes("Host: api.pachube.com" & ControlChars.CrLf & _
                                           "X-PachubeApiKey: " & apiKey & ControlChars.CrLf & _
                                           "Content-Type: text/csv" & ControlChars.CrLf & _
                                           "Content-Length: " & content.Length & ControlChars.CrLf & ControlChars.CrLf))
        sktCosm.Send(Encoding.UTF8.GetBytes(content))
    End Sub

    Private Sub SendRequestToThingSpeak(ByVal s As Socket, ByVal request As String)
        ' Poll waits up to 500 ms (its argument is in microseconds) for the reply to become
        ' readable; the reply itself is not read before the caller closes the socket.
        s.Send(Encoding.UTF8.GetBytes(request), request.Length, SocketFlags.None)
        s.Poll(500 * 1000, SelectMode.SelectRead) ' Delay up to 500 ms
    End Sub

    ''' <summary>
    ''' Truncates, without rounding, to at most two digits after the first '.': "12.3456" has PosDot
    ''' 2 and 5 &lt; 7, giving "12.34"; "12.3" fails 5 &lt; 4 and is returned as is; text with no
    ''' '.' passes through unchanged.
    ''' </summary>
    Private Function To2Decs(ByVal Value As String) As String
        Dim PosDot As Integer
        'value als gelijk 
        'currentsolardeliver 
        'currentconsumingelectra 
        'solardeliveryday 
        'solardeliverynight 
        'consumedelectranight 
        'consumedelectraday 
        'consumedgas.tostring()
        PosDot = Value.IndexOf(".")
        If PosDot <> -1 AndAlso PosDot + 3 < Value.Length Then
            Return Value.Substring(0, Value.IndexOf(".") + 3)
        Else
            Return Value
        End If
    End Function

    'Open a socket to a server by its hostname
    Private Function Connect(ByVal host As String) As Socket
        ' Only the first resolved address is used, and every service is reached on
        ' cnstDataServerPort.
        Dim hostEntry As IPHostEntry = Dns.GetHostEntry(host)
        Dim ipAddress As IPAddress = hostEntry.AddressList(0)
        Dim endpoint As New IPEndPoint(ipAddress, cnstDataServerPort)
        Dim sktServer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            sktServer.Connect(endpoint)
        Catch ex As Exception
            ' The socket is closed before rethrowing so a failed connect leaves nothing open; the
            ' caller's Catch handles the error.
            sktServer.Close()
            Throw
        End Try
        ' NoDelay sends small writes at once; sends give up after 5 seconds.
        sktServer.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, True)
        sktServer.SendTimeout = 5000
        Return sktServer

    End Function

#End Region

#Region "WiteToSdCard"

    ''' <summary>
    ''' Appends one fixed-width row of the current readings to a per-day log inside a per-month
    ''' folder, creating the folder, the file and a header line when they are missing. The row's
    ''' time is the last decode time, not the write time; any error just prints a debug line.
    ''' </summary>
    Private Sub WriteToSDcard()
        ' Folder and file names come from the current date, so a new folder starts each month and
        ' a new file each day.
        Dim strPathName As String = "\SD\" & System.DateTime.Now.ToString("MM(MMM)-yyyy")
        Dim strFileName As String = strPathName & "\" & System.DateTime.Now.ToString("dd-MM(MMM)-yyyy-") & ".log"

        Try
            If Not (File.Exists(strFileName)) Then
                If Not (Directory.Exists(strPathName)) Then
                    Directory.CreateDirectory(strPathName)
                End If
                ' The header is written only when the file did not exist yet; its column widths
                ' match the PadLeft widths used below.
                Using swLogFile As New StreamWriter(strFileName, True)
                    swLogFile.WriteLine("      Tijd    Zon Nu  Verbr Nu Verbr Hoog Verbr Laag  Zon Hoog  Zon Laag       Gas")
                End Using
            End If
            Using swLogFile As New StreamWriter(strFileName, True)
                Dim strTemp As String = ""
                strTemp = PadLeft(p1Now.LastTimeReceivedTelegram.ToString("HH:mm"), 10) & _
                          PadLeft(p1Now.CurrentSolarDeliver.ToString(), 10) & _
                          PadLeft(p1Now.CurrentConsumingElectra.ToString(), 10) & _
                          PadLeft(p1Now.ConsumedElectraDay.ToString(), 11) & _
                          PadLeft(p1Now.ConsumedElectraNight.ToString(), 11) & _
                          PadLeft(p1Now.SolarDeliveryDay.ToString(), 10) & _
                          PadLeft(p1Now.SolarDeliveryNight.ToString(), 10) & _
                          PadLeft(p1Now.ConsumedGas.ToString(), 10)
                swLogFile.WriteLine(strTemp)
            End Using

        Catch ex As Exception
            Debug.Print("Error Writing to SD Card")
        End Try

    End Sub
    ''' <summary>
    ''' Right-aligns strPad in iLen characters by adding ten spaces in front and cutting from the
    ''' left: "12:30" with iLen 10 starts at 10+5−10 = 5 of 15 characters, giving "     12:30". Text
    ''' longer than iLen loses its leftmost characters, and an iLen more than ten above the text
    ''' length gives a negative start and throws.
    ''' </summary>
    Private Function PadLeft(ByVal strPad As String, ByVal iLen As Integer) As String
        Dim Wit As String = "          "

        Return (Wit & strPad).Substring(10 + strPad.Length - iLen)
    End Function
#End Region

#Region "Decode Telegram from NL meter to Usefull Vars"
    ''' <summary>
    ''' Finds each marker in the telegram and parses the text after it into p1Now; a marker that is
    ''' missing leaves the previous value. A failed conversion ends the whole call through the
    ''' swallowed exception, so the later markers, the day baseline and the timestamp are not
    ''' updated.
    ''' </summary>
    Private Sub DecodeTelegram(ByVal strTelegram As String)
        Dim strTemp As String = ""
        Dim iPos As Integer = 0
        ' The loop indexes this array by eP1 value, so the eP1 members from ConsumedElectraNight
        ' to ConsumedGas must map in order onto these positions.
        Dim strTelegramMark() As String = {":1.8.1(", ":1.8.2(", ":2.8.1(", ":2.8.2(", ":2.7.0(", ":1.7.0(", "6.14.0(", ")(m3)"}


        ' Starting one below today's day makes the first decode count as a new day, so the
        ' baselines are set at startup; on day 1 it starts at 0, which still differs.
        Static intToday As Integer = System.DateTime.Now.Day - 1 ' Making it -1 does trigger for the fist time yet after the TeLEGRAM arrives
        Dim I As eP1
        Try
            For I = eP1.ConsumedElectraNight To eP1.ConsumedGas

                iPos = strTelegram.IndexOf(strTelegramMark(I))
                If iPos <> -1 Then
                    strTemp = strTelegram.Substring(iPos + (strTelegramMark(I).Length))
                    Select Case I
                        Case eP1.ConsumedGas
                            ' The gas value is the next bracketed group after the ")(m3)" marker,
                            ' e.g. ")(m3)" then CrLf then "(01234.567)" gives 1234.567.
                            iPos = strTemp.IndexOf("(")
                            If iPos <> -1 Then
                                strTemp = strTemp.Substring(iPos + "(".Length)
                                iPos = strTemp.IndexOf(")")
                                If iPos <> -1 Then
                                    p1Now.ConsumedGas = CSng(strTemp.Substring(0, iPos))
                                End If
                            End If
                        Case eP1.CurrentElectraRate
                            iPos = strTemp.IndexOf(")")
                            If iPos <> -1 Then
                                ' Tariff code 1 means Night (low), any other number Day; e.g.
                                ' "0001)" parses to 1, giving Night.
                                p1Now.ElectraRate = If(CInt(strTemp.Substring(0, iPos)) = 1, ElectraRate.Night, ElectraRate.Day)
                            End If
                        Case eP1.CurrentSolarDeliver, eP1.CurrentConsumingElectra
                            ' The lowercased copy is used only to search; it has the same length,
                            ' so iPos fits the original text: "0000.45*kW)" gives "0000.45", which
                            ' is 0.45.
                            iPos = strTemp.ToLower.IndexOf("*kw)")
                            If iPos <> -1 Then

                                strTemp = strTemp.Substring(0, iPos)
                                Select Case I
                                    Case eP1.CurrentSolarDeliver
                                        p1Now.CurrentSolarDeliver = CSng(strTemp)
                                    Case Else
                                        p1Now.CurrentConsumingElectra = CSng(strTemp)
                                End Select

                            End If

                        Case Else

                            ' Meter totals end in "*kWh)"; e.g. "01234.567*kWh)" gives 1234.567.
                            iPos = strTemp.ToLower.IndexOf("*kwh)")
                            If iPos <> -1 Then
                                strTemp = strTemp.Substring(0, iPos)
                                Select Case I
                                    Case eP1.ConsumedElectraNight
                                        p1Now.ConsumedElectraNight = CSng(strTemp)
                                    Case eP1.ConsumedElectraDay
                                        p1Now.ConsumedElectraDay = CSng(strTemp)
                                    Case eP1.SolarDeliveredNight
                                        p1Now.SolarDeliveryNight = CSng(strTemp)
                                    Case eP1.SolarDeliveredDay
                                        p1Now.SolarDeliveryDay = CSng(strTemp)
                                End Select
                            End If
                    End Select
                End If
            Next
            'If at start Store values to vars to show, when publishing it's only added.
            If intToday <> System.DateTime.Now.Day Then
                ' New day
                intToday = System.DateTime.Now.Day
                ' Baselines are taken from the telegram just decoded at the first pass of a new
                ' day; "today" values are totals minus these.
                P1Historic.SolarToday = p1Now.SolarDeliveryDay + p1Now.SolarDeliveryNight
                P1Historic.ElectraToday = p1Now.ConsumedElectraDay + p1Now.ConsumedElectraNight
                P1Historic.GasToday = p1Now.ConsumedGas
            End If
            ' Set even when no marker matched, so it records the last decode pass rather than the
            ' last telegram arrival.
            p1Now.LastTimeReceivedTelegram = System.DateTime.Now
            DispVars()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Prints every p1Now value to the debug output after each decode that did not fail.
    ''' </summary>
    Private Sub DispVars()
        Debug.Print(p1Now.LastTimeReceivedTelegram.ToString)
        Debug.Print(p1Now.ConsumedElectraNight.ToString)
        Debug.Print(p1Now.ConsumedElectraDay.ToString)
        Debug.Print(p1Now.ConsumedGas.ToString)
        Debug.Print(p1Now.SolarDeliveryDay.ToString)
        Debug.Print(p1Now.SolarDeliveryNight.ToString)
        Debug.Print(If(p1Now.ElectraRate = ElectraRate.Night, "Night (Low)", "Day (High)"))
        Debug.Print(p1Now.CurrentSolarDeliver.ToString)
        Debug.Print(p1Now.CurrentConsumingElectra.ToString)
    End Sub
#End Region

#Region "Thread of a Web Server to be able to read the Values"
    ''' <summary>
    ''' Single-threaded TCP command server on cnstServerPort: each connection gets one read, one
    ''' handled command, at most one reply, then it is closed.
    ''' </summary>
    Public Class WebServer

        Private serverThread As Thread = Nothing

        Public Sub New()
            serverThread = New Thread(AddressOf StartServer)
            serverThread.Priority = ThreadPriority.BelowNormal
        End Sub

        Public Sub Start()
            serverThread.Start()
        End Sub

        ''' <summary>
        ''' Binds to all interfaces with a backlog of 1; connections are served one after another.
        ''' </summary>
        Private Sub StartServer()
            ListIP(cnstServerPort)
            Using sktServer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                sktServer.Bind(New IPEndPoint(IPAddress.Any, cnstServerPort))
                sktServer.Listen(1)

                While True
                    Try
                        Using clientSocket As Socket = sktServer.Accept()
                            ' Waits up to 50 ms (50000 µs) for request data; a connection that
                            ' sends nothing in time is closed without a reply.
                            If clientSocket.Poll(50000, SelectMode.SelectRead) Then
                                ' The buffer is sized to the bytes already available, so only the
                                ' first part of a request sent in several segments is handled.
                                Dim arrBuffer(clientSocket.Available - 1) As Byte
                                Dim iCountRTotal As Int32

                                iCountRTotal = clientSocket.Receive(arrBuffer)
                                If iCountRTotal > 0 Then
                                    Dim strMemotext As New String(System.Text.Encoding.UTF8.GetChars(arrBuffer))
                                    Dim strTemp As String
                                    strTemp = ServerRequest(strMemotext, clientSocket)
                                    If Not strTemp Is Nothing Then
                                        ' HTML replies go out with no status line or headers; the
                                        ' Send length is the character count, which equals the
                                        ' byte count only for ASCII.
                                        clientSocket.Send(System.Text.Encoding.UTF8.GetBytes(strTemp), 0, strTemp.Length, SocketFlags.None)
                                    End If
                                End If
                            End If
                        End Using
                    Catch ex As Exception
                    End Try
                End While
            End Using
        End Sub
#Region "Interpet the server request"

        ''' <summary>
        ''' Reads the request target as "command" or "command:argument". It returns HTML for the
        ''' caller to send, or Nothing when it has already written to the socket itself (directory,
        ''' download) or when nothing should be sent.
        ''' </summary>
        Private Function ServerRequest(ByVal strRequest As String, ByVal sktServer As Socket) As String
            Dim strTarget As String = ""
            Dim strFilename As String
            Dim strReading() As String
            If strRequest.Length > 5 Then
                ' Skips the first five characters, "GET /" for a GET request, and lowercases the
                ' rest: "GET /test HTTP/1.1" becomes "test http/1.1".
                strTarget = strRequest.Substring(5, strRequest.Length - 5).ToLower()
            Else
                Return Nothing
            End If
            Dim i As Integer = strTarget.IndexOf("http/1")
            If i = -1 Then
                Return Nothing
            End If
            ' Cuts just before the space that precedes "http/1": "test http/1.1" gives i = 5 and
            ' "test". If "http/1" starts the target, the length is −1 and Substring throws, caught
            ' in StartServer.
            strTarget = strTarget.Substring(0, i - 1)

            ' E.g. "download:sd/a.log" splits into {"download", "sd/a.log"}.
            strReading = strTarget.Split(":"c)

            ' Statics shared by all requests: a single authorised client address and its expiry; a
            ' password from another address replaces the first one.
            Static dtPassUntil As DateTime
            Static strPassedAddress As String = ""
            Dim strClientAddress As String = CType(sktServer.RemoteEndPoint, IPEndPoint).Address.ToString()
            Select Case strReading(0)
                Case cnstPasswordForWebServer
                    dtPassUntil = DateTime.Now.AddMinutes(5)
                    strPassedAddress = strClientAddress
                    Return "<html><body> Pass correct, 5 minutes remaining </body></hmtl>"
                Case "telegram"
                    SyncLock sbTelegram
                        Return "<html><body> Command Telegram: " & " <br /> " & " <br /> " & sbTelegram.ToString & " </body></hmtl>"
                    End SyncLock

                Case "email"
                    Return "<html><body> Email send </body></hmtl>"

                Case "test"
                    Return "<html><body> Command TEST " & "<br /> " & _
                                                            "LastTimeReceivedTelegram: " & p1Now.LastTimeReceivedTelegram.ToString() & "<br /> " & _
                                                            "ConsumedElectraNight: " & To2Decs(p1Now.ConsumedElectraNight.ToString()) & "<br /> " & _
                                                            "ConsumedElectraDay: " & To2Decs(p1Now.ConsumedElectraDay.ToString()) & "<br /> " & _
                                                            "ConsumedGas: " & To2Decs(p1Now.ConsumedGas.ToString()) & "<br /> " & _
                                                            "SolarDeliveryDay: " & To2Decs(p1Now.SolarDeliveryDay.ToString()) & "<br /> " & _
                                                            "SolarDeliveryNight: " & To2Decs(p1Now.SolarDeliveryNight.ToString()) & "<br /> " & _
                                                            "ElectraRate: " & (If(p1Now.ElectraRate = ElectraRate.Night, "Night (Low)", "Day (High)")).ToString() & "<br /> " & _
                                                            "CurrentSolarDeliver: " & To2Decs(p1Now.CurrentSolarDeliver.ToString()) & "<br /> " & _
                                                            "CurrentConsumingElectra: " & To2Decs(p1Now.CurrentConsumingElectra.ToString()) & " </body></hmtl>"

                Case "googlegauge_w_kw_temp"
                    'Not in use
                Case "delete"
                    ' Delete needs the password from this same address within the last five
                    ' minutes; dtPassUntil starts at the DateTime default, so every delete fails
                    ' until a password is given.
                    If DateTime.Now > dtPassUntil OrElse strClientAddress <> strPassedAddress Then
                        Return "<html><body> Pass Needed </body></hmtl>"
                    End If
                    If strReading.Length <> 2 Then Return Nothing
                    ' The path is not normalised here, so it must already be in "/sd/..." form:
                    ' "delete:/sd/a.log" gives "\sd\a.log".
                    strFilename = (ReplaceS(strReading(1)))
                    If Not IsInsideSDFolder(strFilename) Then Return Nothing
                    If File.Exists(strFilename) Then
                        File.Delete(strFilename)
                        Return "<html><body> File Delete: " & strFilename & "</body></hmtl>"
                    End If
                Case "directory"
                    Try
                        Dim FilesStartFolder() As String = {"\SD\"}
                        For Each sFolder As String In FilesStartFolder
                            If Directory.Exists(sFolder) Then
                                ' The listing is written straight to the socket; Nothing is
                                ' returned, so no other reply follows.
                                ProcessDirectory(sFolder, sktServer)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Case "download"
                    If strReading.Length <> 2 Then Return Nothing
                    Try
                        strFilename = (ReplaceS(strReading(1)))
                        ' Normalises the path to begin with "\sd\": "a.log" and "sd\a.log" both
                        ' become "\sd\a.log", and "\a.log" becomes "\sd\a.log".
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

                        If IsInsideSDFolder(strFilename) AndAlso File.Exists(strFilename) Then
                            ' Sends the header first, with Content-Length taken from the file
                            ' length, then streams the file in 1 KB chunks until Read returns 0.
                            Using mFileStream As New FileStream(strFilename, FileMode.Open, FileAccess.Read)
                                Dim strHead As String = "HTTP/1.0 200 OK" & vbCr & vbLf & _
                                                        "Content-Type: text/plain" & vbCr & vbLf & _
                                                        "Content-Disposition: attachment; filename=" & strFilename & vbCr & vbLf & _
                                                        "Content-Length: " & mFileStream.Length.ToString() & vbCr & vbLf & _
                                                        "Connection: close" & vbCr & vbLf & vbCr & vbLf
                                sktServer.Send(Text.Encoding.UTF8.GetBytes(strHead), strHead.Length, SocketFlags.None)
                                Dim buffer(1023) As Byte
                                Dim read As Integer
                                Do
                                    read = mFileStream.Read(buffer, 0, buffer.Length)
                                    If read = 0 Then
                                        Exit Do
                                    End If
                                    sktServer.Send(buffer, read, SocketFlags.None)
                                Loop
                            End Using
                        End If
                    Catch ex As Exception
                    End Try

                Case "netduino"
                    ' Needs an argument; without one strReading(1) throws and the exception
                    ' reaches StartServer's Catch.
                    If strReading(1) = "reboot" Then
                        PowerState.RebootDevice(False)
                    End If


            End Select

            Return Nothing
        End Function

        ''' <summary>
        ''' Accepts only paths that begin with "\sd\" in any case and contain no ".." part; e.g.
        ''' "\sd\..\x" returns False.
        ''' </summary>
        Private Function IsInsideSDFolder(ByVal strPath As String) As Boolean
            If strPath.ToLower().IndexOf("\sd\") <> 0 Then Return False
            For Each strPart As String In strPath.Split("\"c)
                If strPart.Trim() = ".." Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Replaces every '/' with '\', one character at a time: "/sd/a.log" becomes "\sd\a.log".
        ''' </summary>
        Private Function ReplaceS(ByVal strFilename As String) As String
            Dim strTemp As String = ""
            Dim I As Integer
            For I = 0 To strFilename.Length - 1
                strTemp = strTemp & If(strFilename.Substring(I, 1) = "/", "\", strFilename.Substring(I, 1))
            Next
            Return strTemp
        End Function

        ''' <summary>
        ''' Sends every file path under the folder, depth first, each followed by "&lt;br /&gt;";
        ''' the +6 is that tag's length.
        ''' </summary>
        Private Sub ProcessDirectory(ByVal strTargetDirectory As [String], ByVal Server As Socket)
            Dim fileEntries As [String]() = Directory.GetFiles(strTargetDirectory)

            For Each fileName As String In fileEntries
                Server.Send(System.Text.Encoding.UTF8.GetBytes(fileName & "<br />"), fileName.Length + 6, SocketFlags.None)
            Next

            Dim subdirectoryEntries As [String]() = Directory.GetDirectories(strTargetDirectory)
            For Each subdirectory As String In subdirectoryEntries
                ProcessDirectory(subdirectory, Server)
            Next
        End Sub

        ''' <summary>
        ''' Prints each network interface's address and subnet mask next to the port.
        ''' </summary>
        Private Sub ListIP(ByVal port As Integer)
            For Each ni As Microsoft.SPOT.Net.NetworkInformation.NetworkInterface In Microsoft.SPOT.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                Debug.Print("LOCAL IP:  " & ni.IPAddress & " -Port- " & port.ToString & "   -SubMask- " & ni.SubnetMask)
            Next
        End Sub
#End Region

    End Class
#End Region

#Region "Time via NTP"
    ''' <summary>
    ''' Gets UTC from NTP servers and converts it to local time with the summer-time offset.
    ''' </summary>
    Public Class SetNetduinoTime
        'Return a correctly adjusted DateTime
        Public Shared Function NTPTimeInArray() As DateTime
            ' Servers are tried in order and the first answer wins; the loop stops after the fifth
            ' failure.
            Dim NTPServer() As String = {"nist1-ny.ustiming.org", "nist.time.nosc.us", "time-a.nist.gov", "nist1-ny.ustiming.org", "nist.time.nosc.us"}
            Dim IntStart As Integer = 0
            Dim dtReturn As DateTime
            Do
                Try
                    dtReturn = NTPTime(NTPServer(IntStart))
                Catch ex As Exception
                    ' GoTo jumps past Exit Do so the next server is tried.
                    GoTo Volgende
                End Try
                Exit Do
Volgende:
                IntStart += 1
                If IntStart > 4 Then
                    ' Fixed fallback used once every server has failed.
                    dtReturn = New DateTime(1985, 5, 12, 9, 1, 10)
                    Exit Do
                End If
            Loop
            Return dtReturn
        End Function

        ''' <summary>
        ''' Sends a 48-byte NTP request over UDP port 123 to the first resolved address, reads the
        ''' reply's transmit timestamp and returns UTC plus 1 hour outside summer time or plus 2
        ''' inside it. Socket errors close the socket and are rethrown to the caller.
        ''' </summary>
        Private Shared Function NTPTime(ByVal TimeServer As String) As DateTime
            Dim ipEndPoint As New IPEndPoint(Dns.GetHostEntry(TimeServer).AddressList(0), 123)
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim NTPData(47) As Byte
            Array.Clear(NTPData, 0, 48)
            ' The first byte marks the packet as a client request; all other bytes stay zero.
            NTPData(0) = &H1B
            s.SendTimeout = 5000
            s.ReceiveTimeout = 5000
            Try
                s.SendTo(NTPData, ipEndPoint)
                s.Receive(NTPData)
            Catch ex As Exception
                s.Close()
                Throw
            End Try

            ' The reply's transmit timestamp starts at byte 40: four big-endian bytes of whole
            ' seconds, then four of fraction.
            Const serverReplyTime As Byte = 40

            ' Get the seconds part
            Dim intpart As Long = 0
            Dim fractpart As Long = 0
            For i As Integer = 0 To 3
                intpart = (intpart << 8) Or NTPData(serverReplyTime + i)
            Next
            For i As Integer = 4 To 7
                fractpart = (fractpart << 8) Or NTPData(serverReplyTime + i)
            Next
            ' The fraction is in units of 1/2^32 second, so &H80000000 adds 500 ms.
            Dim milliseconds As Long = CLng(intpart * 1000 + (fractpart * 1000) / &H100000000L)
            s.Close()

            Dim timeSpan As TimeSpan = TimeSpan.FromTicks(milliseconds * TimeSpan.TicksPerMillisecond)
            ' NTP seconds are counted from the start of 1900.
            Dim dateTime As New DateTime(1900, 1, 1)
            dateTime += timeSpan
            'Is DST Plus 1
            If dateTime.Month < 3 OrElse dateTime.Month > 10 Then
                ' no DST
                Return dateTime.AddHours(1)
            End If
            ' April to September is always summer time.
            If dateTime.Month > 3 AndAlso dateTime.Month < 10 Then
                Return dateTime.AddHours(2)
            End If
            If dateTime.Month = 3 Then
                ' Day − DayOfWeek is the date of the Sunday on or before today; below 25 means the
                ' last Sunday (25–31) has not come yet. E.g. Wednesday the 20th: 20 − 3 = 17 < 25.
                If dateTime.Day - dateTime.DayOfWeek < 25 Then
                    Return dateTime.AddHours(1)
                End If
                ' On the changeover Sunday, times before 01:00 UTC are still standard time.
                If dateTime.DayOfWeek = DayOfWeek.Sunday AndAlso dateTime.Hour < 1 Then
                    Return dateTime.AddHours(1)
                End If
                Return dateTime.AddHours(2)
            Else
                ' dateTime.Month = 10
                If dateTime.Day - dateTime.DayOfWeek < 25 Then
                    ' October mirrors March: summer time lasts until 01:00 UTC on the last Sunday.
                    Return dateTime.AddHours(2)
                End If
                If dateTime.DayOfWeek = DayOfWeek.Sunday AndAlso dateTime.Hour < 1 Then
                    Return dateTime.AddHours(2)
                End If
                Return dateTime.AddHours(1)
            End If

        End Function
    End Class
#End Region

#Region "Serial poort monitor"
    ''' <summary>
    ''' Owns a lowest-priority thread that reads telegrams from the meter's serial port and
    ''' publishes each complete one into sbTelegram.
    ''' </summary>
    Public Class ReadSerialP1poort

        Private readerThread As Thread = Nothing

        Public Sub New()
            readerThread = New Thread(AddressOf StartReadP1poort)
            readerThread.Priority = ThreadPriority.Lowest
        End Sub

        Public Sub Start()
            readerThread.Start()
        End Sub

        Private Sub StartReadP1poort()
            Dim sbDataDump As New StringBuilder
            Dim iCharRead As Integer = 0
            ' 9600 baud, 7 data bits, even parity, one stop bit.
            Dim Port As New SerialPort("COM2", 9600, Parity.Even, 7, StopBits.One)

            Port.Open()

            While True

                Try
                    If Port.BytesToRead() > 0 Then
                        sbDataDump.Clear()
                        ' Reads byte by byte until '!' (33) ends the telegram or 600 characters
                        ' are collected; iCharRead is reset to 0 only after a complete telegram.
                        While (Port.CanRead() AndAlso iCharRead <> 33 AndAlso sbDataDump.Length() < 600)
                            iCharRead = Port.ReadByte()
                            sbDataDump.Append(ChrW(iCharRead))
                        End While
                        Port.Flush()

                        'Telegram ends with ! (33)
                        If iCharRead = 33 Then
                            ' The whole text is replaced under the lock, so readers never see a
                            ' half-written telegram.
                            SyncLock sbTelegram
                                sbTelegram.Clear()
                                sbTelegram.Append(sbDataDump.ToString())
                            End SyncLock
                            iCharRead = 0
                            ' After each telegram the thread sleeps 8 s, so at most one telegram
                            ' is taken in that window.
                            Thread.Sleep(8000)
                        End If
                    End If

                Catch ex As Exception
                End Try
            End While

        End Sub

    End Class

#End Region

End Module
