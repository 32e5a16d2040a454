' Stand-in for the outside services that the programs dial, run in the network namespace netduino
' whose hosts file points their names at this machine (see README, "Stand-ins"):
' - the data services (api.pachube.com, thingspeak.com, api.thingspeak.com, pvoutput.org,
'   emoncms.org): one server on TCP port 80 that records every request it receives, request line,
'   headers and body, in the log named as its argument, and answers 200 OK;
' - the time servers: one NTP server on UDP port 123 that answers each 48-byte request with the
'   current UTC time in bytes 40 to 47.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Services
    Private LogFile As String

    Sub Main(ByVal args() As String)
        LogFile = args(0)
        Dim time As New Thread(AddressOf ServeTime)
        time.IsBackground = True
        time.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 80)
        listener.Start()
        Console.WriteLine("services: data services on port 80, time on port 123, log " & LogFile)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(AddressOf Record, client)
        Loop
    End Sub

    ' A request ends when its body (Content-Length) is complete, when the caller closes, or after
    ' a second of silence: some callers send no HTTP version or no closing blank line.
    Private Sub Record(ByVal state As Object)
        Using client As TcpClient = CType(state, TcpClient)
            Dim socket As Socket = client.Client
            socket.ReceiveTimeout = 1000
            Dim received As New MemoryStream()
            Dim buffer(4095) As Byte
            Try
                Do
                    Dim count As Integer = socket.Receive(buffer)
                    If count = 0 Then Exit Do
                    received.Write(buffer, 0, count)
                Loop Until IsComplete(Encoding.UTF8.GetString(received.ToArray()))
            Catch ex As SocketException
            End Try
            If received.Length = 0 Then Return
            SyncLock LogFile
                File.AppendAllText(LogFile, "=== " & DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") & " UTC" & vbLf & Encoding.UTF8.GetString(received.ToArray()) & vbLf)
            End SyncLock
            Try
                socket.Send(Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf))
            Catch ex As SocketException
            End Try
        End Using
    End Sub

    Private Function IsComplete(ByVal request As String) As Boolean
        Dim ending As Integer = request.IndexOf(vbCrLf & vbCrLf)
        Dim blank As Integer = 4
        If ending < 0 Then ending = request.IndexOf(vbLf & vbLf) : blank = 2
        If ending < 0 Then Return False
        Dim length As Integer = 0
        For Each line As String In request.Substring(0, ending).Split(ControlChars.Lf)
            If line.ToLower().StartsWith("content-length:") Then length = CInt(line.Substring(15).Trim())
        Next
        Return request.Length - ending - blank >= length
    End Function

    Private Sub ServeTime()
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 123))
        Do
            Dim caller As New IPEndPoint(IPAddress.Any, 0)
            Dim request() As Byte = udp.Receive(caller)
            If request.Length <> 48 Then Continue Do
            Dim reply(47) As Byte
            reply(0) = &H1C ' no leap warning, version 3, server
            reply(1) = 1    ' stratum: a primary reference
            Dim sinceEra As TimeSpan = DateTime.UtcNow - New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Dim seconds As Long = CLng(Math.Floor(sinceEra.TotalSeconds))
            Dim fraction As Long = CLng((sinceEra.Ticks Mod TimeSpan.TicksPerSecond) * 4294967296.0 / TimeSpan.TicksPerSecond)
            For i As Integer = 0 To 3
                reply(40 + i) = CByte((seconds >> (24 - 8 * i)) And &HFF)
                reply(44 + i) = CByte((fraction >> (24 - 8 * i)) And &HFF)
            Next
            udp.Send(reply, reply.Length, caller)
        Loop
    End Sub
End Module
