Imports Microsoft.SPOT
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Alert
''' <summary>
''' A background thread that sends one e-mail a day at a set hour. It restarts the board when
''' storage writes stop.
''' </summary>
Public Class AlertNotification

    Const cnstTimerNotActivated As Integer = -1
    Dim AlertThread As New Threading.Thread(AddressOf AlertTimer)
    ''' <summary>
    ''' -1 disables the daily e-mail. Only the parameterless constructor keeps it. The other
    ''' constructor defaults to hour 0, and the property clamps to 0..23, so neither can disable it.
    ''' </summary>
    Dim m_EmailAlertHour As Integer = cnstTimerNotActivated
    Dim m_Port As Integer = 25
    Dim m_Content As String = ""
    Dim m_Subject As String = ""
    Dim m_bDidSendAlertThisDay As Boolean = False
    Dim m_day As Integer = -1
    ''' <summary>
    ''' In ticks. 0 keeps the storage watchdog off until a caller sets it.
    ''' </summary>
    Dim m_LastTimeSendToStorage As Long = 0
    Dim m_TriggerAlertAfterSendToStorageInSecs As Integer = 0
    Dim m_WakeUpIntervalSecs As Integer = 300


    Public Sub New()
        AlertThread.Priority = Threading.ThreadPriority.Lowest
    End Sub

    ' constructor
    Public Sub New(ByVal Subject As String, Optional ByVal Content As String = "", Optional HourToSend As Integer = 0, Optional Port As Integer = 25)
        m_Subject = Subject
        m_Content = Content
        m_EmailAlertHour = HourToSend
        m_Port = Port
        AlertThread.Priority = Threading.ThreadPriority.Lowest
    End Sub

    Public Sub Start()

        AlertThread.Start()

    End Sub


    '#######################
    '#######################
    '#######################

    Private Sub AlertTimer()

        While (True)
            Try
                ' m_day starts at -1, so the first pass always clears the flag.
                If m_day <> DateTime.Now.Day Then
                    m_bDidSendAlertThisDay = False
                    m_day = DateTime.Now.Day
                End If
                If m_bDidSendAlertThisDay = False Then
                    ' The hour is checked only once per wake-up. With 300 seconds that is about 12
                    ' chances per hour. An interval of 3600 seconds or more can skip the hour.
                    If (m_EmailAlertHour = DateTime.Now.Hour) AndAlso m_EmailAlertHour <> cnstTimerNotActivated Then
                        ' The flag is set before sending, so a send that throws is not retried
                        ' that day.
                        m_bDidSendAlertThisDay = True
                        eMail()
                    End If
                End If

                ' every time sd card could not record L values from eerui.dat on sd card ~ reset the device.
                ' don't be afraid to lose the L values - in case this would happen multiple times a day, it means everything is not working
                If m_LastTimeSendToStorage > 0 AndAlso m_TriggerAlertAfterSendToStorageInSecs > 0 Then
                    ' TicksPerSecond is Long, so the product is Long. For example, 3600 seconds
                    ' gives 36,000,000,000 ticks.
                    If ((m_LastTimeSendToStorage + m_TriggerAlertAfterSendToStorageInSecs * TimeSpan.TicksPerSecond) < DateTime.Now.Ticks) Then
                        ' do reset
                        ' try to dump the important data to sd card

                        If System.IO.Directory.Exists("\sd\") Then
                            ' The marker must be written so the first decode after restart reloads
                            ' the saved data. Without \sd\ the board restarts without saving.
                            MainClassReadoutP1Poort.SaveDummyFileToTriggerAutoReloadAfterReset()
                            MainClassReadoutP1Poort.SaveMemoryToFile()
                        End If

                        Debug.Print("reset")
                        PowerState.RebootDevice(False)

                    End If
                End If

            Catch ex As Exception

            End Try

            System.Threading.Thread.Sleep(m_WakeUpIntervalSecs * 1000) ' default 5 minutes
        End While
    End Sub


    Private Sub eMail(Optional ByVal Subject As String = "", Optional ByVal Content As String = "")

        If Subject = "" Then
            Subject = m_Subject
        End If

        If Content = "" Then
            Content = m_Content
        End If

        Dim sender As New IPEndPoint(System.Net.Dns.GetHostEntry("").AddressList(0), m_Port)
        Dim server As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        ' The line holding only "." ends the SMTP DATA section.
        Dim Message As String = "Subject: " & Subject & vbCr & vbLf & _
                                     "From: """" <>" & vbCr & vbLf & _
                                     "To: """" <>" & vbCr & vbLf & vbCr & vbLf & _
                                     Content & vbCr & vbLf & "." & vbCr & vbLf

        Try
        server.Connect(sender)
        server.Send(Text.Encoding.UTF8.GetBytes("HELO " & vbCr & vbLf))
        ' Server replies are never read. These 200 ms pauses only space the commands, about 1.2
        ' seconds in all.
        Threading.Thread.Sleep(200)
        server.Send(Text.Encoding.UTF8.GetBytes("MAIL FROM: " & vbCr & vbLf))
        Threading.Thread.Sleep(200)
        server.Send(Text.Encoding.UTF8.GetBytes("RCPT TO: " & vbCr & vbLf))
        Threading.Thread.Sleep(200)
        server.Send(Text.Encoding.UTF8.GetBytes("DATA" & vbCr & vbLf))
        Threading.Thread.Sleep(200)
        server.Send(Text.Encoding.UTF8.GetBytes(Message))
        Threading.Thread.Sleep(200)
        server.Send(Text.Encoding.UTF8.GetBytes("QUIT" & vbCr & vbLf))
        Threading.Thread.Sleep(200)
        Finally
        server.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This does not set the daily flag, so a manual send does not suppress the scheduled one.
    ''' </summary>
    Public Sub sendEmail(Optional ByVal Subject As String = "", Optional ByVal Content As String = "")

        If Subject = "" Then
            Subject = m_Subject
        End If

        If Content = "" Then
            Content = m_Content
        End If

        eMail(Subject, Content)
    End Sub


    '#######################
    '#######################
    '#######################

    Public Property WakeUpIntervalSecs() As Integer

        Get
            Return m_WakeUpIntervalSecs
        End Get
        Set(ByVal value As Integer)
            m_WakeUpIntervalSecs = value
        End Set
    End Property


    ''' <summary>
    '''  Subject of email to be sent
    ''' </summary>
    Public Property Subject() As String

        Get
            Return m_Subject
        End Get
        Set(ByVal value As String)
            m_Subject = value
        End Set
    End Property

    ''' <summary>
    '''  Content of email to be sent
    ''' </summary>
    Public Property Content() As String

        Get
            Return m_Content
        End Get
        Set(ByVal value As String)
            m_Content = value
        End Set
    End Property

    Public Property Port() As Integer

        Get
            Return m_Port
        End Get
        Set(ByVal value As Integer)
            m_Port = value
        End Set
    End Property


    ''' <summary>
    ''' At which hour should an event be triggered when passing
    ''' Using this configuration one will receive an email on eg 23:00u to confirm that the device is still up and running
    ''' As the telegram might occur every even and every 10 seconds using the WakeUpIntervalSecs, in case of egv using refresh intervals every
    ''' minute, the timer change be tested every minute but will only send the flag once a day
    ''' At which hour has to be <> -1 to activate
    ''' </summary>
    Public Property EmailAlertHour() As Integer

        Get
            Return m_EmailAlertHour
        End Get
        Set(ByVal value As Integer)
            m_EmailAlertHour = Math.Min(23, Math.Max(0, value))
        End Set
    End Property

    ''' <summary>
    ''' Time (in ticks) at which eerui.dat was last successfully sent to device storage
    ''' Only applicable when sd card is used for data storage
    ''' </summary>
    Public Property LastTimeSendToStorage() As Long

        Get
            Return m_LastTimeSendToStorage
        End Get
        Set(ByVal value As Long)
            ' Callers must store DateTime.Now.Ticks after each successful write. Otherwise the
            ' watchdog restarts the board once the trigger time passes.
            m_LastTimeSendToStorage = value
        End Set
    End Property

    ''' <summary>
    ''' Number of seconds after the last successful send to device storage after which the device will reset (possible sd card problem?)
    ''' Only applicable when sd card is used for data storage
    ''' </summary>
    Public Property TriggerAlertAfterSendToStorageInSecs() As Integer

        Get
            Return m_TriggerAlertAfterSendToStorageInSecs
        End Get
        Set(ByVal value As Integer)
            m_TriggerAlertAfterSendToStorageInSecs = value
        End Set
    End Property


    '#######################
    '#######################
    '#######################

    ReadOnly Property IsEmailSendToday() As Boolean
        Get
            ' This reflects only the scheduled send, not calls to sendEmail.
            Return m_bDidSendAlertThisDay
        End Get
    End Property


End Class
End Namespace
