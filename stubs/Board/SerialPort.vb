' Stand-in for the Micro Framework's SerialPort, a Stream (see README, "Stand-ins"). Compiled into
' a program's own source, it takes the place of System.dll's. It opens its port name as a file in
' the working folder, the FIFO COM2 that the start command makes: what is written there is the
' meter speaking.
Imports System.IO
Imports System.Threading

Namespace Global.System.IO.Ports
    Public Class SerialPort
        Inherits Stream
        Private ReadOnly m_PortName As String
        Private m_File As FileStream
        Private ReadOnly m_Received As New Global.System.Collections.Generic.Queue(Of Byte)

        ''' <summary>
        ''' In this stub the baud rate, parity, data bits and stop bits are ignored, whereas the
        ''' real SerialPort sets the line up with them.
        ''' </summary>
        Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Parity, ByVal dataBits As Integer, ByVal stopBits As StopBits)
            m_PortName = portName
        End Sub

        ''' <summary>Opened for reading and writing, the FIFO outlives each writer.</summary>
        Public Sub Open()
            m_File = New FileStream(m_PortName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Dim pump As New Thread(AddressOf Receive)
            pump.IsBackground = True
            pump.Start()
        End Sub

        Private Sub Receive()
            Dim buffer(255) As Byte
            Do
                Dim count As Integer = m_File.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Return
                SyncLock m_Received
                    For i As Integer = 0 To count - 1
                        m_Received.Enqueue(buffer(i))
                    Next
                    Monitor.PulseAll(m_Received)
                End SyncLock
            Loop
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock m_Received
                    Return m_Received.Count
                End SyncLock
            End Get
        End Property

        Public Overrides Function ReadByte() As Integer
            SyncLock m_Received
                While m_Received.Count = 0
                    Monitor.Wait(m_Received)
                End While
                Return m_Received.Dequeue()
            End SyncLock
        End Function

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Dim done As Integer = 0
            While done < count AndAlso (done = 0 OrElse BytesToRead > 0)
                buffer(offset + done) = CByte(ReadByte())
                done += 1
            End While
            Return done
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return m_File IsNot Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Write always throws here and CanWrite is False, whereas the real SerialPort sends the
        ''' bytes out through the port.
        ''' </summary>
        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
