Imports Microsoft.SPOT.Hardware

Namespace MultiOutputPorts
    ' Multi-output to change data to parallel bits.
    Public Class IC
        ' 74HC595 , serial in, parallel output shift register

        ' Data - > ser                   - serial data input (16 is voor digitale pin1)
        ' Clock -> sck to SHCP         - shift register clock input
        ' Latch - > rck=latch to STcp   - storage register clock input

        Private m_data As OutputPort
        Private m_clock As OutputPort
        Private m_latch As OutputPort


        Private m_pin As Cpu.Pin

        Private Shared bits() As Integer = {1, 2, 4, 8, 16, 32, 64, 128}
        ''' <summary>
        ''' Each mask is 255 minus the matching bit. pinDx must be 0 to 7, or the lookup fails.
        ''' </summary>
        Private Shared masks() As Integer = {254, 253, 251, 247, 239, 223, 191, 127}
        ' saved state
        Private OutputState As Integer


        Sub New(ByVal dataPin As Cpu.Pin, ByVal clockPin As Cpu.Pin, ByVal latchPin As Cpu.Pin)

            ' Each chip has its own ports and bit state.
            m_data = New OutputPort(dataPin, False)
            m_clock = New OutputPort(clockPin, False)
            m_latch = New OutputPort(latchPin, False)
        End Sub

        Private Sub updateOutputD(value As Integer)
            Dim b As Integer
            ' Latch low while shifting keeps the outputs steady. The rising latch copies all eight
            ' bits at once.
            m_latch.Write(False)
            For i = 0 To 7
                ' The most significant bit goes out first, so after eight clocks bit 7 sits on Q7.
                ' Value 5 drives Q0 and Q2 high.
                b = value And 128
                value *= 2
                m_data.Write(b = 128)
                m_clock.Write(True)
                Threading.Thread.Sleep(1)
                m_clock.Write(False)
            Next
            m_latch.Write(True)
        End Sub

        Public Sub Write(ByVal pinDx As Integer, ByVal state As Boolean)
            ' reset BIT of pinDx:
            OutputState = OutputState And masks(pinDx)
            Debug.Print("IC ONOFF")
            ' set pinDx to correct state
            If state = True Then
                OutputState = OutputState Or bits(pinDx)
            End If
            ' shift data to 74HC595
            updateOutputD(OutputState)
        End Sub


    End Class


End Namespace
