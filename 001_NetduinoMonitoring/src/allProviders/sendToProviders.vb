' Sends one prepared data string to a web service over plain HTTP on port 80, from a background
' thread. Start stores the provider, data, feed or system ID and API key, then starts the thread,
' so each instance sends only once. SendToDataProviders resolves the provider's host and connects.
' It then writes a request shaped for that provider, waits briefly for a reply without reading it,
' and closes the socket. StillSending lets a caller poll whether that send is still in progress.
Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.Net.sockets
Imports Microsoft.SPOT

Namespace allProviders
Public Class SendToProviders

    Private m_Host As Socket
    Private m_ProviderThread As Thread = Nothing
    Private m_DataToSend As String
    Private m_SendingData As Boolean
    Private m_FeedID_or_SID As String
    Private m_ApiKey As String
    Private m_Provider As Providers  '// 0=Cosm  1-PVOutput 2=ThingSpeak

    Public Sub New()
        m_ProviderThread = New Thread(AddressOf Me.SendToDataProviders)
        m_ProviderThread.Priority = ThreadPriority.Normal
    End Sub

    ''' <summary>
    ''' The fields are set before the thread starts, so the thread sees them. Calling this a second
    ''' time fails, because the thread cannot be restarted.
    ''' </summary>
    Public Sub Start(ByVal provider As Providers, ByVal Data As String, ByVal feedID_or_SID As String, ByVal ApiKey As String)
        m_Provider = provider
        m_DataToSend = Data
        m_FeedID_or_SID = feedID_or_SID
        m_ApiKey = ApiKey
        m_ProviderThread.Start()
    End Sub

    ''' <summary>
    ''' Stops the send thread wherever it currently is.
    ''' </summary>
    Public Sub Abort()
        m_ProviderThread.Abort()
    End Sub


    Public Sub SendToDataProviders()
        Dim endPoint As IPEndPoint
        Try
            ' Any provider not matched here, including OpenEnergyMonitor and sdCard, resolves to
            ' emoncms.org.
            Dim remoteHosts As String = If(m_Provider = Providers.ThingSpeak, "thingspeak.com", If(m_Provider = Providers.Cosm, "api.pachube.com", If(m_Provider = Providers.PVOutput, "pvoutput.org", "emoncms.org")))
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(remoteHosts)

            ' Only the first resolved address is used.
            endPoint = New IPEndPoint(hostEntry.AddressList(0), 80)
            ' Set only after the DNS lookup succeeds, so a failed lookup leaves StillSending false
            ' throughout.
            m_SendingData = True
            m_Host = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            ' NoDelay makes the small header writes go out at once instead of being held back to
            ' be combined.
            m_Host.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.NoDelay, True)

            ' Timeouts are in milliseconds: three seconds for sending and one second for
            ' receiving.
            m_Host.SendTimeout = 3000
            m_Host.ReceiveTimeout = 1000
            Debug.Print("Try to send....to")

            m_Host.Connect(endPoint)
            Select Case m_Provider
                Case Providers.Cosm
                    ' The Cosm request goes out in three writes. Content-Length counts characters,
                    ' so it matches the byte count only when the data is plain ASCII.
                    m_Host.SendTo(Encoding.UTF8.GetBytes("PUT /v2/feeds/" + m_FeedID_or_SID + ".csv HTTP/1.1" & vbCrLf), endPoint)
                    m_Host.SendTo(Encoding.UTF8.GetBytes("Host: api.pachube.com" & vbCrLf & "X-PachubeApiKey: " & m_ApiKey & vbCrLf & "Content-Type: text/csv" & vbCrLf & "Content-Length: " & m_DataToSend.Length & vbCrLf & vbCrLf), endPoint)
                    m_Host.SendTo(Encoding.UTF8.GetBytes(m_DataToSend), endPoint)
                    ' Waits up to 500000 microseconds (half a second) for reply data; the result
                    ' is ignored and nothing is read.
                    m_Host.Poll(500000, SelectMode.SelectRead)
                Case Providers.ThingSpeak
                    ' The whole ThingSpeak request goes out in a single write, with bare LF line
                    ' endings and a form-encoded body.
                    m_Host.SendTo(Encoding.UTF8.GetBytes("POST /update HTTP/1.1" & vbLf & "Host: api.thingspeak.com" & vbLf & "Connection: close" & vbLf & "X-THINGSPEAKAPIKEY: " & m_ApiKey & vbLf & "Content-Type: application/x-www-form-urlencoded" & vbLf & "Content-Length: " & m_DataToSend.Length & vbLf & vbLf & m_DataToSend), endPoint)
                    m_Host.Poll(500000, SelectMode.SelectRead)
                Case Providers.PVOutput
                    Debug.Print("PvOutput")
                    Debug.Print(m_FeedID_or_SID)
                    Debug.Print(m_DataToSend)
                    ' The date and time come from the device clock, formatted as yyyyMMdd and
                    ' HH:mm. The data is appended unescaped as the v2 parameter.
                    m_Host.SendTo(Encoding.UTF8.GetBytes("GET /service/r2/addstatus.jsp?key=" & m_ApiKey & "&sid=" & m_FeedID_or_SID & "&d=" & DateTime.Now.ToString("yyyyMMdd") & "&t=" & DateTime.Now.ToString("HH:mm") & "&v2=" & m_DataToSend & " HTTP/1.1" & vbCrLf & "Host: pvoutput.org" & vbCrLf & vbCrLf), endPoint)
                    m_Host.Poll(500000, SelectMode.SelectRead)
                Case Providers.OpenEnergyMonitor
                    ' The data is wrapped in braces and passed as the json query parameter.
                    m_Host.SendTo(Encoding.UTF8.GetBytes("GET /emoncms3/api/post?apikey=" & m_ApiKey & "&json={" & m_DataToSend & "} HTTP/1.1" & vbCrLf & "Host: emoncms.org" & vbCrLf & vbCrLf), endPoint)
                    m_Host.Poll(500000, SelectMode.SelectRead)
            End Select
            m_Host.Close()
            Debug.Print("Oké, stil connection")
        Catch ex As Exception
            If m_Host IsNot Nothing Then m_Host.Close()
        End Try
        ' Cleared after both success and failure, so pollers always see the send end.
        m_SendingData = False

    End Sub

    Public ReadOnly Property StillSending() As Boolean
        Get
            Return m_SendingData
        End Get
    End Property

    ''' <summary>
    ''' Only valid once the thread has created the socket; m_Host is Nothing before that.
    ''' </summary>
    Public Sub Close()
        m_Host.Close()
    End Sub

End Class
End Namespace
