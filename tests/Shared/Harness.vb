' Test helpers: a program started as a user starts it (stubs/board.sh), fed through standard
' input and the FIFO COM2, asked through its web server; and reflection on a program's module.
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

Public Module Harness
    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "stubs", "board.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Return folder
    End Function

    ''' <summary>What the stand-in data services have received so far.</summary>
    Public Function ServicesLog() As String
        Dim log As String = Path.Combine(Root, "run", "services.log")
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    ''' <summary>Waits until the services log grows by a request that holds the text.</summary>
    Public Function NextRequest(ByVal before As Integer, ByVal text As String, ByVal seconds As Integer) As String
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            Dim added As String = ServicesLog().Substring(before)
            For Each request As String In added.Split(New String() {"=== "}, StringSplitOptions.RemoveEmptyEntries)
                If request.Contains(text) Then Return request
            Next
            Threading.Thread.Sleep(250)
        Loop While DateTime.Now < until
        Return ""
    End Function

    ''' <summary>One request to a program's web server, as a browser at the address sends it; the whole answer.</summary>
    Public Function Web(ByVal port As Integer, ByVal command As String, Optional ByVal from As String = "127.0.0.1") As String
        Using client As New TcpClient(New Net.IPEndPoint(Net.IPAddress.Parse(from), 0))
            client.Connect("127.0.0.1", port)
            client.ReceiveTimeout = 15000
            Dim request() As Byte = Encoding.UTF8.GetBytes("GET /" & command & " HTTP/1.1" & vbCrLf & "Host: netduino" & vbCrLf & vbCrLf)
            client.GetStream().Write(request, 0, request.Length)
            Using reader As New StreamReader(client.GetStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>Runs the action while the host names point at 127.0.0.3, where nothing listens.</summary>
    Public Sub WithRefusingHosts(ByVal names() As String, ByVal action As Action)
        Dim hosts As String = File.ReadAllText("/etc/hosts")
        Dim others As String = hosts
        For Each name As String In names
            others = others.Replace(" " & name & " ", " ")
        Next
        File.WriteAllText("/etc/hosts", "127.0.0.3 " & String.Join(" ", names) & vbLf & others)
        Try
            action()
        Finally
            File.WriteAllText("/etc/hosts", hosts)
        End Try
    End Sub

    ''' <summary>What the action prints on standard output.</summary>
    Public Function Printed(ByVal action As Action) As String
        Dim saved As TextWriter = Console.Out
        Dim captured As New StringWriter()
        Console.SetOut(captured)
        Try
            action()
        Finally
            Console.SetOut(saved)
        End Try
        Return captured.ToString()
    End Function

    Public Function Field(ByVal program As Type, ByVal name As String) As Object
        Return program.GetField(name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Nothing)
    End Function

    Public Function Invoke(ByVal owner As Type, ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or If(target Is Nothing, BindingFlags.Static, BindingFlags.Instance)
        Try
            Return owner.GetMethod(name, flags).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Module

''' <summary>A program running on the board stand-in, ended with its process group.</summary>
Public Class RunningBoard
    Implements IDisposable
    Private ReadOnly m_Process As Process
    Private ReadOnly m_Output As New StringBuilder()
    Private ReadOnly m_Part As String

    Public Sub New(ByVal part As String)
        m_Part = part
        Dim start As New ProcessStartInfo("setsid", "bash stubs/board.sh " & part) With {
            .WorkingDirectory = Root, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        m_Process = Process.Start(start)
        AddHandler m_Process.OutputDataReceived, AddressOf Received
        AddHandler m_Process.ErrorDataReceived, AddressOf Received
        m_Process.BeginOutputReadLine()
        m_Process.BeginErrorReadLine()
    End Sub

    Private Sub Received(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        SyncLock m_Output
            m_Output.AppendLine(e.Data)
        End SyncLock
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock m_Output
                Return m_Output.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits until the program has printed the text (so many times); False when it has not in time.</summary>
    Public Function WaitFor(ByVal text As String, ByVal seconds As Integer, Optional ByVal times As Integer = 1) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Output.Split(New String() {text}, StringSplitOptions.None).Length <= times
            If DateTime.Now > until Then Return False
            Threading.Thread.Sleep(200)
        End While
        Return True
    End Function

    ''' <summary>The hours between the time the board clock was first set to and UTC now, rounded.</summary>
    Public Function ClockOffsetInHours() As Double
        Dim printed As String = Output.Split(New String() {"Board clock set to "}, StringSplitOptions.None)(1).Substring(0, 19)
        Return Math.Round((DateTime.ParseExact(printed, "yyyy-MM-dd HH:mm:ss", Nothing) - DateTime.UtcNow).TotalHours)
    End Function

    ''' <summary>After the web command netduino:reboot, the board restarts and the program starts again.</summary>
    Public Shared Sub AssertRebootRestarts(ByVal part As String, ByVal port As Integer, ByVal ParamArray before() As String)
        Using board As New RunningBoard(part)
            Assert.True(board.WaitFor("LOCAL IP:", 60), board.Output)
            For Each command As String In before
                Web(port, command)
            Next
            Web(port, "netduino:reboot")
            Assert.True(board.WaitFor("Board restarts", 10), board.Output)
            Assert.True(board.WaitFor("Board clock set to", 30, times:=2), board.Output)
        End Using
    End Sub

    ''' <summary>A line of what the board senses: "pin" or "pin=value".</summary>
    Public Sub Sense(ByVal line As String)
        m_Process.StandardInput.WriteLine(line)
        m_Process.StandardInput.Flush()
    End Sub

    ''' <summary>The meter speaks: the text is written into the FIFO COM2.</summary>
    Public Sub Meter(ByVal telegram As String)
        Using fifo As New FileStream(Path.Combine(Root, "run", m_Part, "COM2"), FileMode.Open, FileAccess.Write)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(telegram)
            fifo.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM -- -" & m_Process.Id).WaitForExit()
        m_Process.WaitForExit(10000)
    End Sub
End Class

Public Module Meter
    ''' <summary>A Dutch smart meter's P1 telegram (DSMR 2.2), as the meter writes it.</summary>
    Public Const Telegram As String = "/ISk5\2ME382-1003" & vbCrLf & vbCrLf &
        "0-0:96.1.1(4B414C37303035313135333133383132)" & vbCrLf &
        "1-0:1.8.1(01234.567*kWh)" & vbCrLf & "1-0:1.8.2(02345.678*kWh)" & vbCrLf &
        "1-0:2.8.1(00123.456*kWh)" & vbCrLf & "1-0:2.8.2(00234.567*kWh)" & vbCrLf &
        "0-0:96.14.0(0001)" & vbCrLf & "1-0:1.7.0(0001.25*kW)" & vbCrLf & "1-0:2.7.0(0000.50*kW)" & vbCrLf &
        "0-0:17.0.0(0999.00*kW)" & vbCrLf & "0-0:96.3.10(1)" & vbCrLf & "0-0:96.13.1()" & vbCrLf & "0-0:96.13.0()" & vbCrLf &
        "0-1:24.1.0(3)" & vbCrLf & "0-1:96.1.0(3238313031353431343030333832323132)" & vbCrLf &
        "0-1:24.3.0(121216110000)(00)(60)(1)(0-1:24.2.1)(m3)" & vbCrLf & "(03456.789)" & vbCrLf &
        "0-1:24.4.0(1)" & vbCrLf & "!" & vbCrLf
End Module

Public Module TimeServer
    ''' <summary>
    ''' What a program's SetNetduinoTime.NTPTime makes of the given UTC time, answered by a time
    ''' server of the test's own at time.test (127.0.0.2, port 123).
    ''' </summary>
    Public Function LocalTimeFor(ByVal program As Type, ByVal utc As DateTime) As DateTime
        Using udp As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.2"), 123))
            Dim answer As New Threading.Thread(
                Sub()
                    Dim caller As New Net.IPEndPoint(Net.IPAddress.Any, 0)
                    udp.Receive(caller)
                    Dim reply(47) As Byte
                    Dim seconds As Long = CLng((utc - New DateTime(1900, 1, 1)).TotalSeconds)
                    For i As Integer = 0 To 3
                        reply(40 + i) = CByte((seconds >> (24 - 8 * i)) And &HFF)
                    Next
                    udp.Send(reply, 48, caller)
                End Sub)
            answer.Start()
            Dim result As Object = Invoke(program.GetNestedType("SetNetduinoTime"), Nothing, "NTPTime", "time.test")
            answer.Join()
            Return CDate(result)
        End Using
    End Function
End Module
