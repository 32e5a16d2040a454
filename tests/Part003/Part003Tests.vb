Imports System.Reflection
Imports NetduinoPlusApplication1.P1Poort

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Program 003 on the board stand-in, with one telegram written into COM2.</summary>
Public Class Program003
    Implements IDisposable
    ''' <summary>
    ''' The services log length is read before the board below starts, because field initializers
    ''' run in declaration order. NextRequest and IndexOf can then search only the requests made by
    ''' this fixture's run.
    ''' </summary>
    Public ReadOnly LogStart As Integer = ServicesLog().Length
    Public ReadOnly Board As New RunningBoard("003")

    Public Sub New()
        ' The printed local IP shows the program is running and has the COM2 FIFO open. Opening a
        ' FIFO for writing waits until it has a reader.
        Board.WaitFor("LOCAL IP:", 60)
        ' The one telegram is written once here, and every test in RunningProgram003Tests reads
        ' what the program made of it.
        Board.Meter(Telegram)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Board.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one Program003 before this class's first test and disposes it after the last. Every
''' test shares one board, and the test order is not fixed, so no test may rely on another's
''' password session or files.
''' </summary>
Public Class RunningProgram003Tests
    Implements IClassFixture(Of Program003)
    Private ReadOnly P As Program003

    Public Sub New(ByVal program As Program003)
        P = program
    End Sub

    ''' <summary>Started as a user starts it, fed through COM2.</summary>
    <Fact>
    Public Sub TestCommandAnswersTheValuesOfTheTelegramWrittenIntoCom2()
        ' The program decodes the telegram some time after the fixture writes it. The loop asks
        ' every 2 s, up to 60 s, until the night value appears.
        Dim answer As String = ""
        Dim until As DateTime = DateTime.Now.AddSeconds(60)
        Do
            Threading.Thread.Sleep(2000)
            answer = Web(61234, "test")
        Loop Until answer.Contains("ConsumedElectraNight: 1234.56") OrElse DateTime.Now > until
        ' The values are cut to two decimals, not rounded: 1234.567 becomes 1234.56 and 2345.678
        ' becomes 2345.67.
        Assert.Contains("ConsumedElectraNight: 1234.56<br /> ConsumedElectraDay: 2345.67<br /> ConsumedGas: 3456.78", answer)
        ' Tariff code 0001 in the telegram is shown as Night (Low). The kW readings 0000.50 and
        ' 0001.25 become 0.5 and 1.25.
        Assert.Contains("ElectraRate: Night (Low)<br /> CurrentSolarDeliver: 0.5<br /> CurrentConsumingElectra: 1.25", answer)
    End Sub

    <Fact>
    Public Sub ClockIsSetFromTheTimeServerAsDutchTime()
        ' The offset is the board clock minus UTC, rounded to whole hours. It is 1 in winter time
        ' and 2 in summer time, depending on when the test runs.
        Assert.Contains(P.Board.ClockOffsetInHours(), {1.0, 2.0})
    End Sub

    <Fact>
    Public Sub TelegramIsKeptAsTheLastTelegram()
        ' This command returns the raw telegram as last received. The gas value sits on its own
        ' line after the (m3) header.
        Dim answer As String = Web(61234, "telegram")
        Assert.Contains("1-0:1.8.1(01234.567*kWh)", answer)
        Assert.Contains("(03456.789)", answer)
    End Sub

    <Fact>
    Public Sub UploadsGoToThingSpeakThenCosmInTurn()
        ' Only requests logged after LogStart count. The test waits up to 60 s for the ThingSpeak
        ' upload.
        Dim thingSpeak As String = NextRequest(P.LogStart, "POST /update", 60)
        Assert.Contains("X-THINGSPEAKAPIKEY: YOUR_THINGSPEAK_API_KEY", thingSpeak)
        ' The kW readings are sent in watts: 0.5 gives 500 and 1.25 gives 1250. field3 is 123.456
        ' + 234.567 = 358.023, cut to 358.02. field4 is 1234.567 + 2345.678 = 3580.245, cut to
        ' 3580.24. field8 is the gas value 3456.789, cut to 3456.78.
        Assert.Contains("field1=500&field2=1250&field3=358.02&field4=3580.24&field5=0&field6=0&field7=0&field8=3456.78", thingSpeak)
        Dim cosm As String = NextRequest(P.LogStart, "PUT /v2/feeds/YOUR_COSM_FEED_ID.csv HTTP/1.1", 60)
        Assert.Contains("X-PachubeApiKey: YOUR_COSM_API_KEY", cosm)
        ' Only one telegram has been read, so the gas consumed today is 0.
        Assert.Contains("ElectraConsumedNow,1250" & vbCrLf & "SolarDeliverNow,500" & vbCrLf & "GasConsumedToday,0" & vbCrLf, cosm)
        Assert.Contains("SolarDeliverLowTarif,123.45" & vbCrLf & "GasConsumedTotal,3456.78", cosm)
        ' Both searches start at LogStart, so the ThingSpeak POST must come before the Cosm PUT in
        ' this run.
        Assert.True(ServicesLog().IndexOf("POST /update", P.LogStart) < ServicesLog().IndexOf("PUT /v2/feeds", P.LogStart))
    End Sub

    <Fact>
    Public Sub WebServerAnswersItsCommandsOnTheCard()
        File.WriteAllText("/SD/web003.txt", "hello")
        Assert.Contains("Email send", Web(61234, "email"))
        ' In this program the gauge command answers with nothing at all.
        Assert.Equal("", Web(61234, "googlegauge_w_kw_temp"))
        Assert.Contains("web003.txt<br />", Web(61234, "directory"))
        Dim download As String = Web(61234, "download:web003.txt")
        Assert.Contains("Content-Length: 5", download)
        ' The body follows the blank line that ends the headers, and Content-Length 5 matches
        ' "hello".
        Assert.EndsWith(vbCrLf & vbCrLf & "hello", download)
        ' The password opens a 5-minute session for the calling address 127.0.0.1.
        Assert.Contains("Pass correct, 5 minutes remaining", Web(61234, "your_password_here"))
        Assert.Contains("Pass Needed", Web(61234, "delete:/sd/web003.txt", "127.0.0.2"))
        Assert.True(File.Exists("/SD/web003.txt"))
        ' The answer shows the path lower-cased with backslashes, as the program normalises it.
        Assert.Contains("File Delete: \sd\web003.txt", Web(61234, "delete:/sd/web003.txt"))
        Assert.False(File.Exists("/SD/web003.txt"))
    End Sub

    <Fact>
    Public Sub PathsOutsideTheCardAreRefused()
        File.WriteAllText("/tmp/outside003.txt", "keep")
        ' The password is given first, so the empty answers below come from the path being refused
        ' and not from a missing password.
        Web(61234, "your_password_here")
        ' Both a "..", climbing out of /sd, and an absolute path elsewhere are refused with an
        ' empty answer.
        Assert.Equal("", Web(61234, "download:/sd/../tmp/outside003.txt"))
        Assert.Equal("", Web(61234, "delete:/tmp/outside003.txt"))
        Assert.Equal("", Web(61234, "delete:/sd/../tmp/outside003.txt"))
        Assert.True(File.Exists("/tmp/outside003.txt"))
    End Sub
End Class

Public Class Reboot003Tests
    <Fact>
    Public Sub RebootCommandRestartsTheBoard()
        ' This starts a second board of its own for part 003. No command is sent before the
        ' reboot, so this program reboots without a password.
        RunningBoard.AssertRebootRestarts("003", 61234)
    End Sub
End Class

Public Class Rules003Tests
    Private Shared ReadOnly Program As Type = GetType(MainClassReadoutP1Poort)

    <Fact>
    Public Sub DecodeFillsTheMeterValuesAndPrintsThem()
        ' Invoke with no target looks up DecodeTelegram as a static member. Printed collects what
        ' it writes to the console.
        Dim shown As String = Printed(Sub() Invoke(Program, Nothing, "DecodeTelegram", Telegram))
        ' p1Now comes in through the P1Poort import and holds the fields DecodeTelegram has just
        ' filled.
        Dim now As P1DecodedTelegramInStructureVars = p1Now
        Assert.Equal({1234.567F, 2345.678F, 123.456F, 234.567F, 1.25F, 0.5F, 3456.789F},
                     {now.ConsumedElectraNight, now.ConsumedElectraDay, now.SolarDeliveryNight, now.SolarDeliveryDay, now.CurrentConsumingElectra, now.CurrentSolarDeliver, now.ConsumedGas})
        Assert.Equal(ElectraRate.Night, now.ElectraRate)
        ' CRLF is folded to LF so the check holds for either line ending in the printout.
        Assert.Contains("1234.567" & vbLf & "2345.678" & vbLf & "3456.789", shown.Replace(vbCrLf, vbLf))
        Assert.Contains("Night (Low)", shown)
    End Sub

    <Fact>
    Public Sub MissingMarkersKeepTheirValuesAndTheDayKeepsItsBaselines()
        ' The first telegram sets the day's baselines. They are read once here to compare after
        ' the second telegram.
        Invoke(Program, Nothing, "DecodeTelegram", Telegram)
        Dim baselines As Object = Field(Program, "P1Historic")
        ' The second telegram raises the night counter to 1240 and switches tariff code 0001 to
        ' 0002. It drops the current-solar line and the (m3) gas header.
        Dim later As String = Telegram.Replace("01234.567", "01240.000").Replace("0-0:96.14.0(0001)", "0-0:96.14.0(0002)").Replace("1-0:2.7.0(0000.50*kW)", "").Replace("(m3)", "")
        ' The marker value 7 shows that a missing current-solar line leaves the field untouched.
        p1Now.CurrentSolarDeliver = 7
        Invoke(Program, Nothing, "DecodeTelegram", later)
        Assert.Equal(1240.0F, p1Now.ConsumedElectraNight)
        Assert.Equal(ElectraRate.Day, p1Now.ElectraRate)
        Assert.Equal(7.0F, p1Now.CurrentSolarDeliver)
        ' With no (m3) header, the gas value from the first telegram stays.
        Assert.Equal(3456.789F, p1Now.ConsumedGas)
        ' The second telegram is read on the same day, so the baselines must be unchanged.
        Assert.Equal(baselines, Field(Program, "P1Historic"))
    End Sub

    <Fact>
    Public Sub AnUploadThatIsRefusedLeavesNoSocketOpen()
        ' Open sockets are counted as entries in /proc/self/fd before and after the uploads.
        Dim before As Integer = Directory.GetFileSystemEntries("/proc/self/fd").Length
        ' Both hosts refuse, so that no upload of this process reaches the log that the running program's tests read.
        WithRefusingHosts({"api.thingspeak.com", "api.pachube.com"},
                          Sub()
                              ' Leaking one socket per refused call would add about 40 entries,
                              ' well past the allowed 4.
                              For i As Integer = 1 To 40
                                  Invoke(Program, Nothing, "EnsembleDataAndSendToDataServers")
                              Next
                          End Sub)
        Assert.InRange(Directory.GetFileSystemEntries("/proc/self/fd").Length - before, -10, 4)
    End Sub

    <Fact>
    Public Sub To2DecsCutsToTwoDecimals()
        ' Values are cut, not rounded, and not padded: -0.0512 gives -0.05, while 1.2 and 12 come
        ' back unchanged.
        Assert.Equal({"1.23", "1.23", "1.2", "12", "-0.05"},
                     {"1.23456", "1.23", "1.2", "12", "-0.0512"}.Select(Function(v) CStr(Invoke(Program, Nothing, "To2Decs", v))).ToArray())
    End Sub

    <Fact>
    Public Sub SummerTimeStartsAndEndsOnTheLastSundaysAt1Utc()
        ' The offset is UTC+1 in winter and UTC+2 in summer.
        Assert.Equal(New DateTime(2026, 1, 15, 13, 0, 0), LocalTimeFor(Program, New DateTime(2026, 1, 15, 12, 0, 0)))
        Assert.Equal(New DateTime(2026, 7, 15, 14, 0, 0), LocalTimeFor(Program, New DateTime(2026, 7, 15, 12, 0, 0)))
        ' On the last Sunday of March, 0:59 UTC is still winter time. From 1:00 UTC, local time
        ' jumps to 3:00.
        Assert.Equal(New DateTime(2026, 3, 29, 1, 59, 0), LocalTimeFor(Program, New DateTime(2026, 3, 29, 0, 59, 0)))
        Assert.Equal(New DateTime(2026, 3, 29, 3, 0, 0), LocalTimeFor(Program, New DateTime(2026, 3, 29, 1, 0, 0)))
        ' A week before the change, the winter offset still holds.
        Assert.Equal(New DateTime(2026, 3, 23, 12, 0, 0), LocalTimeFor(Program, New DateTime(2026, 3, 23, 11, 0, 0)))
        ' On the last Sunday of October, 0:59 UTC is still summer time, giving 2:59. At 1:00 UTC
        ' local time falls back to 2:00.
        Assert.Equal(New DateTime(2026, 10, 25, 2, 59, 0), LocalTimeFor(Program, New DateTime(2026, 10, 25, 0, 59, 0)))
        Assert.Equal(New DateTime(2026, 10, 25, 2, 0, 0), LocalTimeFor(Program, New DateTime(2026, 10, 25, 1, 0, 0)))
        Assert.Equal(New DateTime(2026, 10, 31, 13, 0, 0), LocalTimeFor(Program, New DateTime(2026, 10, 31, 12, 0, 0)))
    End Sub

    <Fact>
    Public Sub SdCardLogGetsAHeaderThenPaddedColumns()
        ' Folder and file names come from today's date and the current culture's month
        ' abbreviation. The file name ends in "-.log".
        Dim folder As String = "/SD/" & DateTime.Now.ToString("MM(MMM)-yyyy")
        Dim log As String = folder & "/" & DateTime.Now.ToString("dd-MM(MMM)-yyyy-") & ".log"
        ' The old log is removed first, so the header must appear exactly once.
        If File.Exists(log) Then File.Delete(log)
        p1Now = New P1DecodedTelegramInStructureVars With {.LastTimeReceivedTelegram = New DateTime(2026, 12, 16, 13, 45, 0),
            .CurrentSolarDeliver = 0.5F, .CurrentConsumingElectra = 1.25F, .ConsumedElectraDay = 2345.5F, .ConsumedElectraNight = 1234.25F,
            .SolarDeliveryDay = 234.5F, .SolarDeliveryNight = 123.25F, .ConsumedGas = 3456.75F}
        ' Two writes give one header followed by one row per call.
        Invoke(Program, Nothing, "WriteToSDcard")
        Invoke(Program, Nothing, "WriteToSDcard")
        ' Each value is right-aligned under its header column, so every row has the same length as
        ' the header line.
        Dim row As String = "     13:45       0.5      1.25     2345.5    1234.25     234.5    123.25   3456.75"
        Assert.Equal({"      Tijd    Zon Nu  Verbr Nu Verbr Hoog Verbr Laag  Zon Hoog  Zon Laag       Gas", row, row}, File.ReadAllLines(log))
        File.Delete(log)
    End Sub
End Class
