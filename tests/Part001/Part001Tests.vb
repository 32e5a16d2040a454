Imports Microsoft.SPOT.Hardware
Imports NetduinoMonitoring

Public Class RegisterTests
    ''' <summary>
    ''' The field is Shared, so this chip's bits carry over from one test to the next in the class;
    ''' each test therefore first writes all eight outputs to a known state.
    ''' </summary>
    Private Shared ReadOnly Register As New MultiOutputPorts.IC(CType(22, Cpu.Pin), CType(23, Cpu.Pin), CType(24, Cpu.Pin))

    ''' <summary>The bits that one Write shifts out, most significant first, each read at its rising clock (a chip on pins 22 to 24, or 25 to 27).</summary>
    Private Shared Function Shifted(ByVal output As Integer, ByVal state As Boolean, Optional ByVal chip As MultiOutputPorts.IC = Nothing, Optional ByVal pin As Integer = 22) As String
        ' data holds the last value printed for the data pin, so each rising clock line appends
        ' the bit that sat on the data pin at that moment.
        Dim bits As String = "", data As String = "", shown As String = ""
        Dim target As MultiOutputPorts.IC = If(chip, Register)
        For Each line As String In Printed(Sub() target.Write(output, state)).Split(ChrW(10))
            ' Substring(9, 1) takes the digit after "pin NN = ", which holds only for two-digit
            ' pin numbers such as 22 to 27.
            If line.StartsWith("pin " & pin & " = ") Then data = line.Substring(9, 1)
            If line = "pin " & pin + 1 & " = 1" Then bits &= data
            If line.StartsWith("pin " & pin + 2 & " = ") Then shown &= line.Substring(9, 1)
        Next
        ' During the Write the latch pin must print 0 and then 1, once each.
        Assert.Equal("01", shown)
        Return bits
    End Function

    <Fact>
    Public Sub WriteSetsOneBitAndShiftsAllEightOutThenLatches()
        For i As Integer = 0 To 7
            Shifted(i, False)
        Next
        ' Bits go out most significant first, so output 2 alone gives 00000100; output 0 then
        ' fills the last character and keeps bit 2: 00000101.
        Assert.Equal("00000100", Shifted(2, True))
        Assert.Equal("00000101", Shifted(0, True))
    End Sub

    <Fact>
    Public Sub EachOutputHasItsOwnBitAndMask()
        For i As Integer = 0 To 7
            Shifted(i, True)
        Next
        ' With all eight set, clearing output 7 clears only the first character: 01111111.
        Assert.Equal("01111111", Shifted(7, False))
        Assert.Equal("01110111", Shifted(3, False))
        Assert.Equal("11110111", Shifted(7, True))
        Assert.Equal("11110110", Shifted(0, False))
    End Sub

    <Fact>
    Public Sub EachChipDrivesItsOwnPinsWithItsOwnBits()
        Dim second As New MultiOutputPorts.IC(CType(25, Cpu.Pin), CType(26, Cpu.Pin), CType(27, Cpu.Pin))
        For i As Integer = 0 To 7
            Shifted(i, False)
        Next
        ' The second chip on pins 25 to 27 keeps its own byte: its output 1 gives 00000010, the
        ' first chip's output 5 then shows 00100000 without that bit, and the second chip's output
        ' 0 gives 00000011.
        Assert.Equal("00000010", Shifted(1, True, second, 25))
        Assert.Equal("00100000", Shifted(5, True))
        Assert.Equal("00000011", Shifted(0, True, second, 25))
    End Sub
End Class

Public Class TemperatureTests
    <Fact>
    Public Sub Tmp36GivesTheMeanOfNineSamplesTenSecondsApart()
        Stubs.Board.Sense("30=233")
        Dim sensor As New Temperature.ReadTemperature(CType(30, Cpu.Pin))
        sensor.Start()
        Threading.Thread.Sleep(35000)
        ' At 35 s fewer than nine ten-second samples can exist and the reading is still 0.0; the
        ' mean at 85 s covers samples taken both before and after the change to 264.
        Assert.Equal("0.0", sensor.Temperature)
        Stubs.Board.Sense("30=264")
        Threading.Thread.Sleep(50000)
        Assert.Equal("30.6", sensor.Temperature)
    End Sub

    <Fact>
    Public Sub Ds18b20ReadsEveryTenSecondsAndAveragesTheKnownReadings()
        Stubs.Board.Sense("31=21.5")
        Dim sensor As New TemperatureOneWire.OneWireSensor(CType(31, Cpu.Pin))
        sensor.Start()
        Threading.Thread.Sleep(2000)
        ' 21.5 °C gives 21.5 × 1.8 + 32 = 70.7 °F, and with a single reading the average equals
        ' it.
        Assert.Equal({21.5F, 70.7F, 21.5F}, {sensor.NowCelcius, sensor.NowFahr, sensor.AveCelcius})
        Stubs.Board.Sense("31=22.5")
        Threading.Thread.Sleep(10000)
        ' The stub bus reports 22.5 × 16 = 360 as Raw; the average of 21.5 and 22.5 is 22.0 °C,
        ' and 22.0 × 1.8 + 32 = 71.6 °F.
        Assert.Equal({360, 22.5F, 22.0F, 71.6F}, {sensor.Raw, sensor.NowCelcius, sensor.AveCelcius, sensor.AveFahr})
    End Sub

    <Fact>
    Public Sub OneWireSignBitGivesBelowZeroAndNoReplyIsUnknown()
        Stubs.Board.Sense("32=-10.125")
        Dim belowZero As New TemperatureOneWire.OneWireSensor(CType(32, Cpu.Pin))
        Dim silent As New TemperatureOneWire.OneWireSensor(CType(33, Cpu.Pin))
        belowZero.Start()
        silent.Start()
        Threading.Thread.Sleep(2000)
        ' -10.125 × 16 = -162 comes back signed, so the sign bit reads as below zero: -10.125 ×
        ' 1.8 + 32 = 13.775 °F.
        Assert.Equal(-162, belowZero.Raw)
        Assert.Equal({-10.125F, 13.775F}, {belowZero.NowCelcius, belowZero.NowFahr})
        Assert.Equal(2730, silent.Raw)
        ' A bus with no value set gives no presence and reads 255 for every byte, and every
        ' reading then shows 999.
        Assert.Equal({999.0F, 999.0F, 999.0F, 999.0F}, {silent.NowCelcius, silent.NowFahr, silent.AveCelcius, silent.AveFahr})
    End Sub
End Class

Public Class ProviderTests
    Private Shared Function Sent(ByVal provider As Providers, ByVal data As String, ByVal id As String, ByVal key As String) As String
        Dim before As Integer = ServicesLog().Length
        Dim sender As New allProviders.SendToProviders()
        sender.Start(provider, data, id, key)
        ' The search starts after the log's earlier length and waits up to 10 s for a request that
        ' carries the key.
        Dim request As String = NextRequest(before, key, 10)
        Dim until As DateTime = DateTime.Now.AddSeconds(5)
        While sender.StillSending AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.False(sender.StillSending)
        Return request
    End Function

    <Fact>
    Public Sub PvOutputGetsTheDataAsV2()
        Dim request As String = Sent(Providers.PVOutput, "1234", "SID9", "pvkey1")
        Assert.Contains("GET /service/r2/addstatus.jsp?key=pvkey1&sid=SID9&d=" & DateTime.Now.ToString("yyyyMMdd") & "&t=", request)
        Assert.Contains("&v2=1234 HTTP/1.1" & vbCrLf & "Host: pvoutput.org" & vbCrLf & vbCrLf, request)
    End Sub

    <Fact>
    Public Sub EachProviderGetsItsOwnRequest()
        Assert.Contains("PUT /v2/feeds/FEED7.csv HTTP/1.1" & vbCrLf & "Host: api.pachube.com" & vbCrLf & "X-PachubeApiKey: cosmkey1" & vbCrLf &
                        "Content-Type: text/csv" & vbCrLf & "Content-Length: 14" & vbCrLf & vbCrLf & "Solar,1.5" & vbCrLf & "G,2",
                        Sent(Providers.Cosm, "Solar,1.5" & vbCrLf & "G,2", "FEED7", "cosmkey1"))
        ' ThingSpeak's request uses bare LF line ends where the others use CRLF. Content-Length 17
        ' is its body's length, as 14 is the Cosm body's length with its CRLF.
        Assert.Contains("POST /update HTTP/1.1" & vbLf & "Host: api.thingspeak.com" & vbLf & "Connection: close" & vbLf & "X-THINGSPEAKAPIKEY: tskey1" & vbLf &
                        "Content-Type: application/x-www-form-urlencoded" & vbLf & "Content-Length: 17" & vbLf & vbLf & "field1=5&field2=6",
                        Sent(Providers.ThingSpeak, "field1=5&field2=6", "", "tskey1"))
        ' The data goes inside braces as the json value.
        Assert.Contains("GET /emoncms3/api/post?apikey=oemkey1&json={power:250} HTTP/1.1" & vbCrLf & "Host: emoncms.org" & vbCrLf & vbCrLf,
                        Sent(Providers.OpenEnergyMonitor, "power:250", "", "oemkey1"))
    End Sub
End Class

Public Class ExampleTests
    <Fact>
    Public Sub ExamplePrintsBothReadingsAndSendsOne()
        Dim before As Integer = ServicesLog().Length
        Using board As New RunningBoard("001")
            board.Sense("14=233")
            board.Sense("5=21.5")
            Assert.True(board.WaitFor("TMP36: 0.0 C, DS18B20: 21.50 C, average 21.50 C", 40), board.Output)
            ' Q0 is the last bit shifted out: the data pin goes high, the clock pulses, and then
            ' the latch goes high.
            Assert.Contains("pin 2 = 1" & vbLf & "pin 3 = 1" & vbLf & "pin 3 = 0" & vbLf & "pin 4 = 1", board.Output)
            Assert.Contains("GET /emoncms3", NextRequest(before, "json={temperature:21.50}", 10))
        End Using
    End Sub
End Class
