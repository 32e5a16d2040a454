' Stand-in for the .NET Micro Framework and Netduino Plus members that this project calls, so that
' its programs run on a PC under Mono. It is no part of the product (see README, "Stand-ins").
' What the board would sense comes from standard input through Stubs.Board.
Namespace Global.Microsoft.SPOT
    Public NotInheritable Class Debug
        Public Shared Sub Print(ByVal text As String)
            Console.WriteLine(text)
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.SPOT.Hardware
    Public NotInheritable Class Cpu
        Public Enum Pin
            GPIO_NONE = -1
        End Enum
    End Class

    Public Class OutputPort
        Private ReadOnly m_Pin As Cpu.Pin

        ''' <summary>
        ''' In this stub initialState is ignored and nothing is printed until Write, whereas the
        ''' real OutputPort drives the pin to that state as soon as it is made.
        ''' </summary>
        Public Sub New(ByVal portId As Cpu.Pin, ByVal initialState As Boolean)
            m_Pin = portId
        End Sub

        Friend ReadOnly Property Pin As Cpu.Pin
            Get
                Return m_Pin
            End Get
        End Property

        Public Sub Write(ByVal state As Boolean)
            Console.WriteLine("pin " & CInt(m_Pin) & " = " & If(state, "1", "0"))
        End Sub
    End Class

    Public Delegate Sub NativeEventHandler(ByVal data1 As UInteger, ByVal data2 As UInteger, ByVal time As DateTime)

    Public Class Port
        Public Enum ResistorMode
            Disabled
            PullDown
            PullUp
        End Enum
        Public Enum InterruptMode
            InterruptNone
            InterruptEdgeLow
            InterruptEdgeHigh
            InterruptEdgeBoth
            InterruptEdgeLevelHigh
            InterruptEdgeLevelLow
        End Enum
    End Class

    ''' <summary>A line "pin" on standard input raises OnInterrupt; a level mode then waits for ClearInterrupt.</summary>
    Public Class InterruptPort
        Inherits Port
        Private ReadOnly m_Pin As Cpu.Pin
        Private ReadOnly m_Level As Boolean
        Private m_Enabled As Boolean
        Private m_Armed As Boolean = True

        Public Event OnInterrupt As NativeEventHandler

        ''' <summary>
        ''' Here the glitch filter and resistor mode are ignored, and edge modes are not told apart:
        ''' any "pin" line raises the event. The real InterruptPort configures the pin and fires
        ''' only on the chosen edge or level.
        ''' </summary>
        Public Sub New(ByVal portId As Cpu.Pin, ByVal glitchFilter As Boolean, ByVal resistor As ResistorMode, ByVal interrupt As InterruptMode)
            m_Pin = portId
            m_Level = interrupt = InterruptMode.InterruptEdgeLevelHigh OrElse interrupt = InterruptMode.InterruptEdgeLevelLow
            Global.Stubs.Board.Attach(Me)
        End Sub

        Friend ReadOnly Property Pin As Cpu.Pin
            Get
                Return m_Pin
            End Get
        End Property

        Public Sub EnableInterrupt()
            m_Enabled = True
        End Sub

        Public Sub ClearInterrupt()
            m_Armed = True
        End Sub

        Friend Sub Raise()
            If Not (m_Enabled AndAlso m_Armed) Then Return
            If m_Level Then m_Armed = False
            ' In this stub data2 is always 1, while the real port passes the pin's state, 0 or 1.
            RaiseEvent OnInterrupt(CUInt(m_Pin), 1UI, DateTime.Now)
        End Sub
    End Class

    ''' <summary>A bus whose pin has a value answers as one DS18B20 at that many °C.</summary>
    Public Class OneWire
        Private ReadOnly m_Pin As Integer
        Private ReadOnly m_Reply As New Global.System.Collections.Generic.Queue(Of Integer)

        Public Sub New(ByVal port As OutputPort)
            m_Pin = port.Pin
            Global.Stubs.Board.Listen()
        End Sub

        Public Function TouchReset() As Integer
            m_Reply.Clear()
            Return If(Global.Stubs.Board.Value(m_Pin).HasValue, 1, 0)
        End Function

        Public Function WriteByte(ByVal command As Integer) As Integer
            Dim celcius As Double? = Global.Stubs.Board.Value(m_Pin)
            If command = &HBE AndAlso celcius.HasValue Then
                Dim raw As Integer = CInt(Math.Round(celcius.Value * 16)) And &HFFFF
                Dim pad() As Integer = {raw And &HFF, raw >> 8, 75, 70, &H7F, &HFF, &HC, &H10, 0}
                For i As Integer = 0 To 7
                    pad(8) = Crc(pad(8), pad(i))
                Next
                For Each b As Integer In pad
                    m_Reply.Enqueue(b)
                Next
            End If
            Return 1
        End Function

        Public Function ReadByte() As Integer
            Return If(m_Reply.Count > 0, m_Reply.Dequeue(), 255)
        End Function

        ' The scratchpad's last byte: the bus's CRC-8 (polynomial x^8 + x^5 + x^4 + 1) of the eight before it.
        Private Shared Function Crc(ByVal crcSoFar As Integer, ByVal value As Integer) As Integer
            For bit As Integer = 0 To 7
                Dim mix As Integer = (crcSoFar Xor value) And 1
                crcSoFar >>= 1
                If mix = 1 Then crcSoFar = crcSoFar Xor &H8C
                value >>= 1
            Next
            Return crcSoFar
        End Function
    End Class

    Public NotInheritable Class PowerState
        ''' <summary>Ends the program with exit code 3; the start command then starts it again.</summary>
        Public Shared Sub RebootDevice(ByVal soft As Boolean)
            Console.WriteLine("Board restarts")
            Console.Out.Flush()
            Environment.Exit(3)
        End Sub
    End Class

    Public NotInheritable Class Utility
        ''' <summary>Prints the time; the host's clock stays as it is.</summary>
        Public Shared Sub SetLocalTime(ByVal time As DateTime)
            Console.WriteLine("Board clock set to " & time.ToString("yyyy-MM-dd HH:mm:ss"))
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.SPOT.Net.NetworkInformation
    Public Class NetworkInterface
        Public IPAddress As String
        Public SubnetMask As String

        Public Shared Function GetAllNetworkInterfaces() As NetworkInterface()
            Dim found As New Global.System.Collections.Generic.List(Of NetworkInterface)
            For Each ni As Global.System.Net.NetworkInformation.NetworkInterface In Global.System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                For Each ua As Global.System.Net.NetworkInformation.UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                    If ua.Address.AddressFamily = Global.System.Net.Sockets.AddressFamily.InterNetwork Then
                        found.Add(New NetworkInterface With {.IPAddress = ua.Address.ToString(), .SubnetMask = If(ua.IPv4Mask Is Nothing, "", ua.IPv4Mask.ToString())})
                    End If
                Next
            Next
            Return found.ToArray()
        End Function
    End Class
End Namespace
