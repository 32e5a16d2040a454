' Stand-in for the Netduino Plus board's own members that this project calls (see Spot.vb and
' README, "Stand-ins"). D13 and the onboard LED keep the board's numbers (18 and 55); the other
' digital pins take their own number, A0 is 14.
Imports Microsoft.SPOT.Hardware

Namespace Global.SecretLabs.NETMF.Hardware
    Public Class AnalogInput
        Private ReadOnly m_Pin As Integer

        Public Sub New(ByVal pin As Cpu.Pin)
            m_Pin = pin
            Global.Stubs.Board.Listen()
        End Sub

        ''' <summary>The value of the last "pin=value" line for this pin, else 0.</summary>
        Public Function Read() As Integer
            Return CInt(If(Global.Stubs.Board.Value(m_Pin), 0))
        End Function
    End Class
End Namespace

Namespace Global.SecretLabs.NETMF.Hardware.NetduinoPlus
    Public NotInheritable Class Pins
        Public Const GPIO_PIN_D2 As Cpu.Pin = CType(2, Cpu.Pin)
        Public Const GPIO_PIN_D3 As Cpu.Pin = CType(3, Cpu.Pin)
        Public Const GPIO_PIN_D4 As Cpu.Pin = CType(4, Cpu.Pin)
        Public Const GPIO_PIN_D5 As Cpu.Pin = CType(5, Cpu.Pin)
        Public Const GPIO_PIN_D10 As Cpu.Pin = CType(10, Cpu.Pin)
        Public Const GPIO_PIN_D13 As Cpu.Pin = CType(18, Cpu.Pin)
        Public Const GPIO_PIN_A0 As Cpu.Pin = CType(14, Cpu.Pin)
        Public Const ONBOARD_LED As Cpu.Pin = CType(55, Cpu.Pin)
    End Class

    Public NotInheritable Class SerialPorts
        ''' <summary>The stand-in SerialPort opens this name as a file (a FIFO) in the working folder.</summary>
        Public Const COM2 As String = "COM2"
    End Class
End Namespace

Namespace Global.SecretLabs.NETMF.Hardware.Netduino
    Public NotInheritable Class Pins
        Public Const ONBOARD_LED As Cpu.Pin = CType(55, Cpu.Pin)
    End Class
End Namespace

Namespace Global.Stubs
    ''' <summary>
    ''' What the board senses, one line of standard input each: "pin" raises OnInterrupt of the
    ''' InterruptPort on that pin; "pin=value" sets what AnalogInput and OneWire on that pin read.
    ''' </summary>
    Public Module Board
        Private ReadOnly Ports As New Global.System.Collections.Generic.List(Of InterruptPort)
        Private ReadOnly Values As New Global.System.Collections.Generic.Dictionary(Of Integer, Double)
        Private Reader As Global.System.Threading.Thread

        Friend Sub Attach(ByVal port As InterruptPort)
            SyncLock Ports
                Ports.Add(port)
            End SyncLock
            Listen()
        End Sub

        Friend Sub Listen()
            SyncLock Values
                If Reader IsNot Nothing Then Return
                Reader = New Global.System.Threading.Thread(AddressOf ReadInput)
                Reader.IsBackground = True
                Reader.Start()
            End SyncLock
        End Sub

        Private Sub ReadInput()
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                Try
                    Sense(line)
                Catch ex As Exception
                    Console.WriteLine("board: not understood: " & line)
                End Try
                line = Console.ReadLine()
            End While
        End Sub

        Public Sub Sense(ByVal line As String)
            Dim parts() As String = line.Trim().Split("="c)
            Dim pin As Integer = Integer.Parse(parts(0).Trim())
            If parts.Length = 2 Then
                SyncLock Values
                    Values(pin) = Double.Parse(parts(1).Trim(), Global.System.Globalization.CultureInfo.InvariantCulture)
                End SyncLock
                Return
            End If
            Dim raised() As InterruptPort
            SyncLock Ports
                raised = Ports.FindAll(Function(p) p.Pin = pin).ToArray()
            End SyncLock
            For Each p As InterruptPort In raised
                p.Raise()
            Next
        End Sub

        Friend Function Value(ByVal pin As Integer) As Double?
            SyncLock Values
                If Values.ContainsKey(pin) Then Return Values(pin)
            End SyncLock
            Return Nothing
        End Function
    End Module
End Namespace
