''' <summary>The build issue's proof of the harness: program 003 as a user starts it.</summary>
<Collection("board")>
Public Class HarnessTest
    <Fact>
    Public Sub TelegramWrittenIntoCom2IsAnsweredByTheTestCommand()
        Using board As New RunningBoard("003")
            Assert.True(board.WaitFor("LOCAL IP:", 60), board.Output)
            board.Meter(Telegram)
            Dim answer As String = ""
            Dim until As DateTime = DateTime.Now.AddSeconds(45)
            Do
                Threading.Thread.Sleep(2000)
                answer = Web(61234, "test")
            Loop Until answer.Contains("ConsumedElectraNight: 1234.56") OrElse DateTime.Now > until
            Assert.Contains("ConsumedElectraNight: 1234.56", answer)
            Assert.Contains("ConsumedElectraDay: 2345.67", answer)
            Assert.Contains("ConsumedGas: 3456.78", answer)
            Assert.Contains("CurrentConsumingElectra: 1.25", answer)
        End Using
    End Sub
End Class
