Imports Monitoring = NetduinoP1Monitoring.MainClassReadoutP1Poort

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Programs002
    ''' <summary>
    ''' Type.GetType with True throws if the P1Poort assembly or type cannot be loaded.
    ''' </summary>
    Public ReadOnly P1Poort As Type = Type.GetType("NetduinoPlusApplication1.P1Poort.MainClassReadoutP1Poort, P1Poort", True)
End Module

Public Class NetduinoP1MonitoringTests
    <Fact>
    Public Sub ClockIsSetFromTheTimeServerAfterFourSeconds()
        Using board As New RunningBoard("002")
            Dim started As DateTime = DateTime.Now
            Assert.True(board.WaitFor("Board clock set to", 30), board.Output)
            Assert.True((DateTime.Now - started).TotalSeconds >= 4)
            ' The offset is +1 h in winter and +2 h in summer, as the summer-time test below pins
            ' down.
            Assert.Contains(board.ClockOffsetInHours(), {1.0, 2.0})
        End Using
    End Sub

    Private Shared Function ReadSettings(ByVal ini As String) As Boolean
        ' Passing Nothing deletes the ini, so the read sees no file; the Finally deletes it again
        ' so that no later test reads it.
        If ini Is Nothing Then File.Delete("/SD/NetduinoP1.ini") Else File.WriteAllText("/SD/NetduinoP1.ini", ini)
        Try
            ' readNetduinoConfig is called as a shared method with no instance; it stores the
            ' settings in shared fields, which keep their values between calls.
            Return CBool(Invoke(GetType(Monitoring), Nothing, "readNetduinoConfig"))
        Finally
            File.Delete("/SD/NetduinoP1.ini")
        End Try
    End Function

    <Fact>
    Public Sub SettingsAreReadFromTheIniWithTheirFloors()
        ' yes, TRUE and true read as true, and No and off as false, with or without spaces; the
        ' line without := is skipped, and 10 and 5 s rise to floors of 30 and 15.
        Assert.True(ReadSettings("Cosm := No" & vbLf & " ThingSpeak := yes" & vbLf & "PVoutput:=TRUE" & vbLf & "OpenEnergyMonitor := off" & vbLf &
                                 "no setting here" & vbLf & "WriteToSDcard := true" & vbLf & "WriteToSDcardIntervalInSeconds := 10" & vbLf & "SendToDataServersIntervalInSeconds := 5"))
        Assert.Equal({False, True, True, False, True}, {Monitoring.mCosm, Monitoring.mThingSpeak, Monitoring.mPVoutput, Monitoring.mOpenEnergyMonitor, Monitoring.mWriteToSDcard})
        Assert.Equal({30, 15}, {Monitoring.mWriteToSDcardIntervalInSeconds, Monitoring.mSendToDataServersIntervalInSeconds})
        Assert.True(ReadSettings("WriteToSDcardIntervalInSeconds := 600" & vbLf & "SendToDataServersIntervalInSeconds := 45"))
        Assert.Equal({600, 45}, {Monitoring.mWriteToSDcardIntervalInSeconds, Monitoring.mSendToDataServersIntervalInSeconds})
    End Sub

    <Fact>
    Public Sub ABadNumberOrNoFileKeepsWhatWasReadBefore()
        Monitoring.mCosm = True
        Monitoring.mWriteToSDcard = True
        ' The bad number makes the read return False: the two lines before it take effect (60 s,
        ' WriteToSDcard off), but Cosm after it stays True.
        Assert.False(ReadSettings("SendToDataServersIntervalInSeconds := 60" & vbLf & "WriteToSDcard := no" & vbLf & "WriteToSDcardIntervalInSeconds := soon" & vbLf & "Cosm := no"))
        Assert.Equal(60, Monitoring.mSendToDataServersIntervalInSeconds)
        Assert.False(Monitoring.mWriteToSDcard)
        Assert.True(Monitoring.mCosm)
        Assert.False(ReadSettings(Nothing))
        Assert.Equal(60, Monitoring.mSendToDataServersIntervalInSeconds)
    End Sub

    <Fact>
    Public Sub SummerTimeStartsAndEndsOnTheLastSundaysAt1Utc()
        For Each program As Type In {GetType(Monitoring), P1Poort}
            ' In 2026 the last Sundays are 29 March and 25 October; 12:00 UTC is 13:00 in January
            ' and 14:00 in July.
            Assert.Equal(New DateTime(2026, 1, 15, 13, 0, 0), LocalTimeFor(program, New DateTime(2026, 1, 15, 12, 0, 0)))
            Assert.Equal(New DateTime(2026, 7, 15, 14, 0, 0), LocalTimeFor(program, New DateTime(2026, 7, 15, 12, 0, 0)))
            Assert.Equal(New DateTime(2026, 3, 28, 23, 0, 0), LocalTimeFor(program, New DateTime(2026, 3, 28, 22, 0, 0)))
            ' The switch falls at 01:00 UTC. On 29 March 00:59 UTC is still 01:59, and 01:00 UTC
            ' jumps to 03:00. On 25 October 00:59 UTC is 02:59, and 01:00 UTC goes back to 02:00.
            Assert.Equal(New DateTime(2026, 3, 29, 1, 59, 0), LocalTimeFor(program, New DateTime(2026, 3, 29, 0, 59, 0)))
            Assert.Equal(New DateTime(2026, 3, 29, 3, 0, 0), LocalTimeFor(program, New DateTime(2026, 3, 29, 1, 0, 0)))
            Assert.Equal(New DateTime(2026, 10, 25, 2, 59, 0), LocalTimeFor(program, New DateTime(2026, 10, 25, 0, 59, 0)))
            Assert.Equal(New DateTime(2026, 10, 25, 2, 0, 0), LocalTimeFor(program, New DateTime(2026, 10, 25, 1, 0, 0)))
            Assert.Equal(New DateTime(2026, 10, 24, 14, 0, 0), LocalTimeFor(program, New DateTime(2026, 10, 24, 12, 0, 0)))
        Next
    End Sub
End Class

''' <summary>Program P1Poort on the board stand-in: a telegram into COM2, two pulses on D10 two seconds apart.</summary>
Public Class ProgramP1Poort
    Implements IDisposable
    ''' <summary>
    ''' This is taken before the board starts, so the tests can pick out this run's requests in the
    ''' services log.
    ''' </summary>
    Public ReadOnly LogStart As Integer = ServicesLog().Length
    Public ReadOnly Board As New RunningBoard("002-p1poort")

    Public Sub New()
        ' LOCAL IP: marks the network as up; only then does the fixture feed the telegram to COM2
        ' and send two pulses on D10 two seconds apart.
        Board.WaitFor("LOCAL IP:", 60)
        Board.Meter(Telegram)
        Board.Sense("10")
        Threading.Thread.Sleep(2000)
        Board.Sense("10")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Board.Dispose()
    End Sub
End Class

''' <summary>
''' IClassFixture gives every test in this class the same ProgramP1Poort, so one board run serves
''' them all and is disposed after the last test.
''' </summary>
Public Class P1PoortTests
    Implements IClassFixture(Of ProgramP1Poort)
    Private ReadOnly P As ProgramP1Poort

    Public Sub New(ByVal program As ProgramP1Poort)
        P = program
    End Sub

    Private ReadOnly Property Watts As Integer
        Get
            Assert.True(P.Board.WaitFor("PulseCount2", 10), P.Board.Output)
            ' Takes the number after the Wattage that follows PulseCount2, up to the line end: a
            ' line Wattage900 gives 900.
            Return CInt(P.Board.Output.Split(New String() {"PulseCount2"}, StringSplitOptions.None)(1).Split(New String() {"Wattage"}, StringSplitOptions.None)(1).Split(ChrW(10))(0))
        End Get
    End Property

    <Fact>
    Public Sub PulsesOnD10AreCountedWithTheWattsSinceTheLastOne()
        ' The range allows for the two pulses not being exactly 2 s apart; the first pulse has no
        ' earlier one, so it reports Wattage0.
        Assert.InRange(Watts, 800, 950)
        Assert.Contains("PulseCount1" & vbLf & "Wattage0" & vbLf, P.Board.Output)
    End Sub

    <Fact>
    Public Sub ClockIsSetFromTheTimeServer()
        Assert.Contains(P.Board.ClockOffsetInHours(), {1.0, 2.0})
    End Sub

    <Fact>
    Public Sub TelegramIsKeptAndDecodedEveryThirtySeconds()
        ' The raw telegram is served as kept. The decoded values appear only after a decode, which
        ' the wait for Night (Low) covers.
        Assert.Contains("1-0:1.8.1(01234.567*kWh)", Web(8080, "telegram"))
        Assert.True(P.Board.WaitFor("Night (Low)", 60), P.Board.Output)
        Assert.Contains("1234.567" & vbLf & "2345.678" & vbLf & "3456.789" & vbLf & "234.567" & vbLf & "123.456", P.Board.Output)
        Dim answer As String = Web(8080, "test")
        ' The web answer rounds to two decimals: 1234.567 becomes 1234.57.
        Assert.Contains("ConsumedElectraNight: 1234.57<br /> ConsumedElectraDay: 2345.68<br /> ConsumedGas: 3456.79", answer)
        Assert.Contains("ElectraRate: Night (Low)<br /> CurrentSolarDeliver: 0.50<br /> CurrentConsumingElectra: 1.25", answer)
    End Sub

    <Fact>
    Public Sub UploadsGoToThingSpeakPvOutputAndCosmInTurn()
        Dim thingSpeak As String = NextRequest(P.LogStart, "POST /update HTTP/1.1", 60)
        Assert.Contains("X-THINGSPEAKAPIKEY: YOUR_THINGSPEAK_API_KEY", thingSpeak)
        ' ThingSpeak gets watts: 0.50 kW solar becomes field1=500, and 1.25 kW consumed becomes
        ' field2=1250.
        Assert.Contains("field1=500&field2=1250&field3=358.02&field4=", thingSpeak)
        Assert.Contains("&field5=0.00&field6=0.00&field7=0.00&field8=3456.79", thingSpeak)
        Dim pvOutput As String = NextRequest(P.LogStart, "GET /service/r2/addstatus.jsp", 45)
        Assert.Contains("?key=YOUR_PVOUTPUT_API_KEY&sid=YOUR_PVOUTPUT_SYSTEM_ID&d=" & DateTime.Now.ToString("yyyyMMdd") & "&t=", pvOutput)
        Assert.Contains("&v1=1&v2=" & Watts & " HTTP/1.1" & vbCrLf & "Host: pvoutput.org", pvOutput)
        Dim cosm As String = NextRequest(P.LogStart, "PUT /v2/feeds/YOUR_COSM_FEED_ID.csv HTTP/1.1", 45)
        Assert.Contains("ElectraConsumedNow,1250" & vbCrLf & "SolarDeliverNow,500" & vbCrLf & "GasConsumedToday,0.00" & vbCrLf, cosm)
        Assert.Contains("SolarDeliverToday,0.00" & vbCrLf & "SolarWattNow," & Watts & vbCrLf & "Solar_KWH_Today,0.00", cosm)
        Dim log As String = ServicesLog()
        ' Searching from LogStart, the first POST must come before the first GET, and that GET
        ' before the first PUT.
        Assert.True(log.IndexOf("POST /update", P.LogStart) < log.IndexOf("GET /service", P.LogStart))
        Assert.True(log.IndexOf("GET /service", P.LogStart) < log.IndexOf("PUT /v2/feeds", P.LogStart))
    End Sub

    <Fact>
    Public Sub WebServerAnswersItsCommandsOnTheCard()
        File.WriteAllText("/SD/web002.txt", "hello")
        Assert.Contains("Email send", Web(8080, "email"))
        Assert.True(P.Board.WaitFor("Night (Low)", 60), P.Board.Output)
        Dim gauge As String = Web(8080, "googlegauge_w_kw_temp")
        Assert.StartsWith("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: application/json" & vbCrLf & vbCrLf & "{""field1"":""3580.2", gauge)
        Assert.Contains(""",""field2"":""358.02"",""field4"":""3456.79""}", gauge)
        Assert.Contains("web002.txt<br />", Web(8080, "directory"))
        Assert.EndsWith("Content-Length: 5" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "hello", Web(8080, "download:web002.txt"))
        Assert.Contains("Pass correct, 5 minutes remaining", Web(8080, "your_password_here"))
        Assert.Contains("Pass Needed", Web(8080, "delete:web002.txt", "127.0.0.2"))
        Assert.True(File.Exists("/SD/web002.txt"))
        Assert.Contains("File Delete: \sd\web002.txt", Web(8080, "delete:web002.txt"))
        Assert.False(File.Exists("/SD/web002.txt"))
    End Sub

    <Fact>
    Public Sub PathsWithTwoDotsAreRefused()
        File.WriteAllText("/tmp/outside002.txt", "keep")
        ' The password is given first, so only the two dots can cause the empty answers.
        Web(8080, "your_password_here")
        Assert.Equal("", Web(8080, "download:../../tmp/outside002.txt"))
        Assert.Equal("", Web(8080, "delete:/sd/../tmp/outside002.txt"))
        Assert.True(File.Exists("/tmp/outside002.txt"))
    End Sub
End Class

Public Class P1PoortRuleTests
    <Fact>
    Public Sub RebootCommandRestartsTheBoard()
        ' This runs its own board apart from the fixture, so the restart does not touch the board
        ' that P1PoortTests read.
        RunningBoard.AssertRebootRestarts("002-p1poort", 8080)
    End Sub

    <Fact>
    Public Sub AMissingMarkerKeepsItsValueAndTheDayKeepsItsBaselines()
        ' Calls the shared decoder directly in the test process, then keeps the day's baselines to
        ' compare after a second telegram.
        Invoke(P1Poort, Nothing, "DecodeTelegram", Telegram)
        Dim baselines As Object = Field(P1Poort, "P1Historic")
        ' The second telegram changes the night reading, drops the solar line and removes the (m3)
        ' marker from the gas value.
        Invoke(P1Poort, Nothing, "DecodeTelegram", Telegram.Replace("01234.567", "01240.000").Replace("1-0:2.7.0(0000.50*kW)", "").Replace(")(m3)", ")"))
        Dim now As Object = Field(P1Poort, "p1Now")
        ' Night takes the new 1240.0; solar delivery and gas keep 0.5 and 3456.789 from the first
        ' telegram, and the baselines stay as they were.
        Assert.Equal({1240.0F, 0.5F, 3456.789F}, {now.ConsumedElectraNight, now.CurrentSolarDeliver, now.ConsumedGas})
        Assert.Equal(baselines, Field(P1Poort, "P1Historic"))
    End Sub
End Class
