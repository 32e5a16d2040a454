Imports System
Imports Microsoft.SPOT.Hardware

Namespace Temperature
    Public Class ReadTemperature
        Dim TemperatureThread As Threading.Thread = Nothing
        Dim m_strTemperature As String = "0.0"
        Dim m_Pin As Cpu.Pin

        Public Sub New(ByVal pinAnalog As Cpu.Pin)
            TemperatureThread = New Threading.Thread(AddressOf ReadTemperatureSensor)
            TemperatureThread.Priority = Threading.ThreadPriority.Lowest
            m_Pin = pinAnalog
        End Sub

        Sub Start()
            TemperatureThread.Start()
        End Sub
        '<Summary>Doc: code for an analog temperature sensor
        'Vout is the analog voltage, it will increase by 10 mV for every degree in C the temperature increases:
        '.01V = 10mV=1°
        'The output has an offset of 500 mV at 0°C.
        'The equation, to go from analog value to centigrade is simple:
        'Centigrade = Vout * 100 - 50
        '</summary>        
        Private Sub ReadTemperatureSensor()
            Dim iSampleCounterTemperature As Integer = 0
            Dim fSampleAccumulatorTemperature As Single = 0.0

            Dim anaTemperature As SecretLabs.NETMF.Hardware.AnalogInput = New SecretLabs.NETMF.Hardware.AnalogInput(m_Pin)
            ' Any exception ends this thread silently, and Temperature then keeps its last value.
            Try
                While (True)

                    ' Divide by 1024 treats the reading as a 10-bit count on a 3.3 V reference.
                    ' Raw 233 gives 0.751 V, and (0.751 - 0.5) * 100 is about 25.1 °C.
                    fSampleAccumulatorTemperature = fSampleAccumulatorTemperature + ((anaTemperature.Read() / 1024.0F * 3.3F - 0.5F) * 100.0F)
                    iSampleCounterTemperature = iSampleCounterTemperature + 1
                    ' Nine samples 10 s apart means the text updates about every 90 s. Until the
                    ' first batch completes, it reads "0.0".
                    If (iSampleCounterTemperature = 9) Then
                        m_strTemperature = (fSampleAccumulatorTemperature / iSampleCounterTemperature).ToString("F1")
                        fSampleAccumulatorTemperature = 0.0
                        iSampleCounterTemperature = 0
                    End If
                    Threading.Thread.Sleep(10000)
                End While
            Catch ex As Exception
            End Try
        End Sub

        Public ReadOnly Property Temperature() As String
            Get
                Return m_strTemperature
            End Get
        End Property
    End Class
End Namespace
