Imports NetduinoPlusApplication1

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Program 004 on the board stand-in, its ini asking PVoutput every 15 s: a telegram into COM2,
''' four pulses on D13 (the first after a start and the last, 0.1 s after the third, out of range),
''' then a command without and one with the web server's password.
''' </summary>
Public Class Program004
    Implements IDisposable
    ''' <summary>
    ''' The log length is taken before the board starts, so only this run's uploads are searched.
    ''' </summary>
    Public ReadOnly LogStart As Integer = ServicesLog().Length
    Public ReadOnly Board As RunningBoard
    Public ReadOnly WithoutPassword, WithPassword As String

    Public Sub New()
        ' The ini is written before the board starts, so the program reads the 15 s PVoutput
        ' interval at startup.
        File.WriteAllText("/SD/NetduinoP1.ini", "PVoutputIntervalInSeconds := 15")
        Board = New RunningBoard("004")
        Board.WaitFor("LOCAL IP:", 60)
        Board.Meter(Telegram)
        ' There are four pulses, with gaps of 2 s, 2 s and 0.1 s. The first has no earlier pulse
        ' to time against, and the last comes too fast, above 5000 W. Only the second and third
        ' are counted.
        For Each pause As Integer In {2000, 2000, 100, 0}
            Board.Sense("18")
            Threading.Thread.Sleep(pause)
        Next
        WithoutPassword = Web(61234, "now")
        WithPassword = Web(61234, "your_password_here")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Board.Dispose()
        ' The ini is deleted after the board ends, including any change the config test wrote into
        ' it.
        File.Delete("/SD/NetduinoP1.ini")
    End Sub
End Class

Public Class RunningProgram004Tests
    Implements IClassFixture(Of Program004)
    Private ReadOnly P As Program004

    Public Sub New(ByVal program As Program004)
        P = program
    End Sub

    Private Function Watts() As String
        ' WaitFor is satisfied once "PulseCount 2" appears at least once. The board output is
        ' passed as the failure message.
        Assert.True(P.Board.WaitFor("PulseCount 2", 10), P.Board.Output)
        ' The text after the first "PulseCount 2" line and "Wattage " is cut at the next LF,
        ' giving the printed wattage.
        Return P.Board.Output.Split(New String() {"PulseCount 2" & vbLf & "Wattage "}, StringSplitOptions.None)(1).Split(ChrW(10))(0)
    End Function

    <Fact>
    Public Sub WebServerWantsItsPasswordFirst()
        Assert.Contains("Pass Needed", P.WithoutPassword)
        Assert.Contains("Pass correct, 5 minutes remaining", P.WithPassword)
        Assert.Contains("Pass Needed", Web(61234, "now", "127.0.0.2"))
        ' An unknown command answers with its name followed by the list of valid commands.
        Assert.Contains("Unknown Command: status<br /><br /><br /><br />Valid Commands are :", Web(61234, "status"))
        Assert.Contains("Email send", Web(61234, "email"))
    End Sub

    <Fact>
    Public Sub PulsesOnD13CountOnlyBetween10And5000Watts()
        Dim counts() As String = P.Board.Output.Split(ChrW(10)).Where(Function(line) line.StartsWith("PulseCount ")).ToArray()
        ' The pulse counts are printed in order: 0 after the first pulse, 1 and 2 after the
        ' counted ones, and 2 again after the rejected fast pulse.
        Assert.Equal({"PulseCount 0", "PulseCount 1", "PulseCount 2", "PulseCount 2"}, counts)
        ' The wattage worked out from the 2 s gap must fall between 800 and 950.
        Assert.InRange(CInt(Watts()), 800, 950)
    End Sub

    <Fact>
    Public Sub ClockIsSetFromTheTimeServer()
        Assert.Contains(P.Board.ClockOffsetInHours(), {1.0, 2.0})
    End Sub

    <Fact>
    Public Sub TelegramIsReadFromCom2AndDecoded()
        Assert.Contains("1-0:1.8.1(01234.567*kWh)", Web(61234, "telegram"))
        Dim now As String = Web(61234, "now")
        ' This program rounds to two decimals: 1234.567 gives 1234.57 and 3456.789 gives 3456.79.
        Assert.Contains("ConsumedElectraNight: 1234.57<br /> ConsumedElectraDay: 2345.68<br /> ConsumedGas: 3456.79", now)
        ' Rounding also pads, so 0.5 is shown as 0.50.
        Assert.Contains("ElectraRate: Night (Low)<br /> CurrentSolarDeliver: 0.50<br /> CurrentConsumingElectra: 1.25", now)
    End Sub

    <Fact>
    Public Sub PvOutputGetsThePulsesWhenTheyChanged()
        ' With the 15 s interval from the ini, a PVoutput request must appear within 40 s.
        Dim request As String = NextRequest(P.LogStart, "GET /service/r2/addstatus.jsp", 40)
        ' The date is today's on the test machine, in yyyyMMdd form, followed by the time
        ' parameter.
        Assert.Contains("?key=YOUR_PVOUTPUT_API_KEY&sid=YOUR_PVOUTPUT_SID&d=" & DateTime.Now.ToString("yyyyMMdd") & "&t=", request)
        ' v2 must equal the wattage the board printed, and the request ends with the Host header
        ' and a blank line.
        Assert.Contains("&v1=1&v2=" & Watts() & " HTTP/1.1" & vbCrLf & "Host: pvoutput.org" & vbCrLf & vbCrLf, request)
    End Sub

    <Fact>
    Public Sub ConfigShowsTheIniAndAChangeRewritesIt()
        ' The config command shows the ini path with backslashes, then its lines.
        Assert.Contains("Command : Config, File \sd\NetduinoP1.ini<br />PVoutputIntervalInSeconds := 15", Web(61234, "config"))
        ' The key is given in lower case. The rewritten file uses the key's own casing and keeps
        ' the existing PVoutput line.
        Dim changed As String = Web(61234, "config:thingspeakintervalinseconds:45")
        Assert.Contains("Change Value thingspeakintervalinseconds to 45", changed)
        Assert.Contains("<br />PVoutputIntervalInSeconds := 15<br />", changed)
        Assert.Contains("ThingSpeakIntervalInSeconds := 45", File.ReadAllText("/SD/NetduinoP1.ini"))
    End Sub

    <Fact>
    Public Sub WebServerFileCommandsStayOnTheCard()
        File.WriteAllText("/SD/web004.txt", "hello")
        File.WriteAllText("/tmp/outside004.txt", "keep")
        Assert.Contains("web004.txt<br />", Web(61234, "directory"))
        Assert.EndsWith(vbCrLf & vbCrLf & "hello", Web(61234, "download:web004.txt"))
        ' A relative name resolves under \sd, so "../" leaving the card is refused with an empty
        ' answer.
        Assert.Equal("", Web(61234, "download:../tmp/outside004.txt"))
        Assert.Equal("", Web(61234, "delete:/sd/../tmp/outside004.txt"))
        Assert.Contains("File Delete : \sd\web004.txt", Web(61234, "delete:web004.txt"))
        ' The second delete of the same file answers FILE Not Found.
        Assert.Contains("FILE Not Found : \sd\web004.txt", Web(61234, "delete:web004.txt"))
        Assert.True(File.Exists("/tmp/outside004.txt"))
    End Sub

    <Fact>
    Public Sub GoogleGaugeAnswersJson()
        ' The gauge is checked only after a telegram is received, because its values come from the
        ' decoded readings.
        Assert.True(P.Board.WaitFor("telegram Received", 30), P.Board.Output)
        Dim gauge As String = Web(61234, "googlegauge_w_kw_temp")
        ' field1 begins with 3580.2, the sum of the two consumption counters, 1234.567 + 2345.678.
        Assert.StartsWith("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: application/json" & vbCrLf & vbCrLf & "{""field1"":""3580.2", gauge)
        ' field2 is 358.02, the solar total 358.023 rounded to two places. field4 is the gas value
        ' 3456.789, rounded to 3456.79.
        Assert.Contains(""",""field2"":""358.02"",""field4"":""3456.79""}", gauge)
    End Sub
End Class

Public Class Rules004Tests
    Private Shared ReadOnly Program As Type = GetType(MainClassReadoutP1Poort)

    <Fact>
    Public Sub RebootCommandRestartsTheBoard()
        ' This program needs the password in the same session before it accepts the reboot
        ' command.
        RunningBoard.AssertRebootRestarts("004", 61234, "your_password_here")
    End Sub

    <Fact>
    Public Sub IniSetsEachServiceAndIntervalWithAFloorOf15()
        ' "yes" does not count as true, so Cosm is off, while "TRUE" switches ThingSpeak on. A
        ' Cosm interval of 5 is raised to 15, and "soon" is not a number, so it becomes 15 as
        ' well. 300 is kept.
        File.WriteAllText("/SD/NetduinoP1.ini", "Cosm := yes" & vbLf & "ThingSpeak := TRUE" & vbLf & "CosmIntervalInSeconds := 5" & vbLf & "OpenEnergyMonitorIntervalInSeconds := soon" & vbLf &
                          "PVoutputIntervalInSeconds := 300" & vbLf & "WriteToSDcard := false" & vbLf & "WriteToSDcardIntervalInSeconds := 20")
        Try
            Assert.True(CBool(Invoke(Program, Nothing, "readNetduinoConfig")))
        Finally
            File.Delete("/SD/NetduinoP1.ini")
        End Try
        Dim servers() As MainClassReadoutP1Poort.Options = MainClassReadoutP1Poort.arDataServers
        Assert.Equal({False, True}, {servers(eDataServer.Cosm).SendToServer, servers(eDataServer.ThingSpeak).SendToServer})
        Assert.Equal({15, 300, 15}, {servers(eDataServer.Cosm).TimeInterval, servers(eDataServer.PVoutput).TimeInterval, servers(eDataServer.OpenEnergyMonitor).TimeInterval})
        Assert.False(MainClassReadoutP1Poort.mWriteToSDcard)
        Assert.Equal(20, MainClassReadoutP1Poort.mWriteToSDcardIntervalInSeconds)
        Assert.False(CBool(Invoke(Program, Nothing, "readNetduinoConfig")))
    End Sub

    <Fact>
    Public Sub TheNextServiceIsTheNextDueInTurnAndTheSleepLastsUntilOneIsDue()
        ' NextTimeToSend is in ticks of 100 ns. Server i is set due (i + 1) × 10 s from now, each
        ' with a 60 s interval.
        Dim now As Long = DateTime.Now.Ticks
        For i As Integer = 0 To 3
            MainClassReadoutP1Poort.arDataServers(i) = New MainClassReadoutP1Poort.Options With {.SendToServer = True, .TimeInterval = 60, .NextTimeToSend = now + (i + 1) * 100000000L}
        Next
        ' Cosm and ThingSpeak are made due now, so two servers are waiting.
        MainClassReadoutP1Poort.arDataServers(eDataServer.Cosm).NextTimeToSend = now
        MainClassReadoutP1Poort.arDataServers(eDataServer.ThingSpeak).NextTimeToSend = now
        ' A server is due, so there is no sleep.
        Assert.Equal(0L, CLng(Invoke(Program, Nothing, "CalcSleepTime")))
        ' Starting from 1, ThingSpeak is the next due server. Choosing it moves its next send 60 s
        ' ahead, which is 600,000,000 ticks, with 1 s of slack for elapsed time.
        Assert.Equal(CInt(eDataServer.ThingSpeak), CInt(Invoke(Program, Nothing, "ValidDataServer", 1)))
        Assert.InRange(MainClassReadoutP1Poort.arDataServers(eDataServer.ThingSpeak).NextTimeToSend - now, 600000000L, 610000000L)
        ' Starting from 3, the search wraps around to Cosm, the other due server.
        Assert.Equal(CInt(eDataServer.Cosm), CInt(Invoke(Program, Nothing, "ValidDataServer", 3)))
        ' Both due servers have been rescheduled, so the search finds nothing and returns -1.
        Assert.Equal(-1, CInt(Invoke(Program, Nothing, "ValidDataServer", 0)))
        ' The earliest remaining enabled server is due 10 to 20 s from now.
        Assert.InRange(CLng(Invoke(Program, Nothing, "CalcSleepTime")), 100000000L, 200000000L)
        MainClassReadoutP1Poort.arDataServers(eDataServer.PVoutput).SendToServer = False
        ' A server with SendToServer off is skipped, so the sleep lasts until the next enabled
        ' one, 20 to 40 s away.
        Assert.InRange(CLng(Invoke(Program, Nothing, "CalcSleepTime")), 200000000L, 400000000L)
    End Sub

    <Fact>
    Public Sub ThingSpeakSwitchesItselfOffOnItsTurn()
        ' ThingSpeak is the only server switched on.
        For i As Integer = 0 To 3
            MainClassReadoutP1Poort.arDataServers(i) = New MainClassReadoutP1Poort.Options With {.SendToServer = i = eDataServer.ThingSpeak, .TimeInterval = 60}
        Next
        Invoke(Program, Nothing, "EnsembleDataAndSendToDataServers")
        ' After one round, ThingSpeak has switched itself off.
        Assert.False(MainClassReadoutP1Poort.arDataServers(eDataServer.ThingSpeak).SendToServer)
    End Sub

    <Fact>
    Public Sub AServerThatRefusesIsTriedAgainOnItsNextTurn()
        For i As Integer = 0 To 3
            MainClassReadoutP1Poort.arDataServers(i) = New MainClassReadoutP1Poort.Options With {.SendToServer = i = eDataServer.ThingSpeak, .TimeInterval = 60}
        Next
        ' thingspeak.com now resolves to an address where nothing listens, so the upload is
        ' refused.
        WithRefusingHosts({"thingspeak.com"}, Sub() Invoke(Program, Nothing, "EnsembleDataAndSendToDataServers"))
        Assert.True(MainClassReadoutP1Poort.arDataServers(eDataServer.ThingSpeak).SendToServer)
        ' A refused upload keeps the server on, and its next send moves a whole interval, about 60
        ' s, ahead.
        Assert.True(MainClassReadoutP1Poort.arDataServers(eDataServer.ThingSpeak).NextTimeToSend > DateTime.Now.AddSeconds(50).Ticks)
    End Sub

    <Fact>
    Public Sub DecodeMapsTariffOneToLowAndTheFirstTelegramSetsTheBaselines()
        Dim reader As New ReadSerialP1poort()
        MainClassReadoutP1Poort.soPulseMeter.intPulseCount = 7
        ' Passing an instance makes Invoke look up DecodeTelegram as an instance method.
        Invoke(GetType(ReadSerialP1poort), reader, "DecodeTelegram", Telegram)
        Assert.Equal(ElectricityTariff.Low, MainClassReadoutP1Poort.p1Now.CurrentElectricityTariff)
        ' Decoding the first telegram resets the pulse count that was set to 7.
        Assert.Equal(0, MainClassReadoutP1Poort.soPulseMeter.intPulseCount)
        ' The baselines are 1234.567 + 2345.678 = 3580.245, then 123.456 + 234.567 = 358.023, then
        ' the gas value 3456.789.
        Assert.Equal({3580.245F, 358.023F, 3456.789F}, {MainClassReadoutP1Poort.P1Historic.ElectraToday, MainClassReadoutP1Poort.P1Historic.SolarToday, MainClassReadoutP1Poort.P1Historic.GasToday})
        ' Tariff code 0002 maps to High, and the low-tariff counter rises to 1240.
        Invoke(GetType(ReadSerialP1poort), reader, "DecodeTelegram", Telegram.Replace("01234.567", "01240.000").Replace("96.14.0(0001)", "96.14.0(0002)"))
        Assert.Equal(ElectricityTariff.High, MainClassReadoutP1Poort.p1Now.CurrentElectricityTariff)
        Assert.Equal(1240.0F, MainClassReadoutP1Poort.p1Now.ConsumedElectricityLowTariff)
        ' The electricity baseline stays at its first value, because only the day's first telegram
        ' sets it.
        Assert.Equal(3580.245F, MainClassReadoutP1Poort.P1Historic.ElectraToday)
    End Sub

    <Fact>
    Public Sub SdLogWritesAHeaderThenValuesWithDecimalCommasOnlyWhenOn()
        ' The log path is yyyyMM/yyyyMMdd.log under /SD, built from today's date.
        Dim log As String = "/SD/" & DateTime.Now.ToString("yyyyMM") & "/" & DateTime.Now.ToString("yyyyMMdd") & ".log"
        If File.Exists(log) Then File.Delete(log)
        MainClassReadoutP1Poort.p1Now = New P1DecodedTelegramFields With {.LastTimeReceivedTelegram = New DateTime(2026, 12, 16, 13, 45, 0),
            .CurrentSolarDelivery = 0.5F, .CurrentPowerConsumption = 1.25F, .ConsumedElectricityHighTariff = 2345.5F, .ConsumedElectricityLowTariff = 1234.25F,
            .SolarDeliveryHighTariff = 234.5F, .SolarDeliveryLowTariff = 123.25F, .ConsumedGas = 3456.75F}
        ' With SD logging off, nothing is written and no file is created.
        MainClassReadoutP1Poort.mWriteToSDcard = False
        Invoke(Program, Nothing, "WriteToSDcard")
        Assert.False(File.Exists(log))
        MainClassReadoutP1Poort.mWriteToSDcard = True
        Invoke(Program, Nothing, "WriteToSDcard")
        ' Columns are separated by semicolons. Each value has two decimals with a decimal comma,
        ' so 0.5 becomes 0,50.
        Assert.Equal({"Time;SolarNow;ConsumedNow;ConsumedHigh;ConsumedLow;SolarHigh;SolarLow;Gas", "13:45;0,50;1,25;2345,50;1234,25;234,50;123,25;3456,75"}, File.ReadAllLines(log))
        File.Delete(log)
    End Sub

    <Fact>
    Public Sub ClockAddsOneHourInWinterAndTwoInSummer()
        Assert.Equal(New DateTime(2026, 1, 15, 13, 0, 0), LocalTimeFor(Program, New DateTime(2026, 1, 15, 12, 0, 0)))
        Assert.Equal(New DateTime(2026, 7, 15, 14, 0, 0), LocalTimeFor(Program, New DateTime(2026, 7, 15, 12, 0, 0)))
        ' The day before the last Sunday of March is still UTC+1, and the day after is UTC+2.
        Assert.Equal(New DateTime(2026, 3, 28, 13, 0, 0), LocalTimeFor(Program, New DateTime(2026, 3, 28, 12, 0, 0)))
        Assert.Equal(New DateTime(2026, 3, 30, 14, 0, 0), LocalTimeFor(Program, New DateTime(2026, 3, 30, 12, 0, 0)))
        ' October works the other way round: the day before its last Sunday is UTC+2, and the day
        ' after is UTC+1.
        Assert.Equal(New DateTime(2026, 10, 24, 14, 0, 0), LocalTimeFor(Program, New DateTime(2026, 10, 24, 12, 0, 0)))
        Assert.Equal(New DateTime(2026, 10, 26, 13, 0, 0), LocalTimeFor(Program, New DateTime(2026, 10, 26, 12, 0, 0)))
    End Sub
End Class
