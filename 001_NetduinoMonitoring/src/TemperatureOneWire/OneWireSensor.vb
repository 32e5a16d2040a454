' Polls a one-wire temperature probe on a background thread about every ten seconds. It keeps the
' newest raw reading and a history of the last eight readings. The constructor only prepares the
' thread, and Start must be called before any reading happens. Each cycle resets the bus,
' broadcasts a conversion with SkipRom and waits for it. It then reads the scratchpad and turns
' the first two bytes into a signed count of 1/16 degree. The public properties convert the fields
' that the loop writes on every call, and 999 stands for an unknown temperature.
Imports System
Imports Microsoft.SPOT.Hardware

Namespace TemperatureOneWire
    Public Class OneWireSensor
        ''' <summary>
        ''' The loop subtracts this wait from cnstSleeptime, so one full cycle takes about 10000 ms
        ''' plus bus time.
        ''' </summary>
        Private Const cnstConversionTime As Integer = 750 'ms
        Private Const cnstSleeptime As Integer = 10000 'ms

        ' OneWire commands
        Private Enum OneWireCommand As Byte
            SearchROM = 240 '0xF0
            ReadRom = 51
            MatchRom = 85
            SkipRom = 204
            AlarmSearch = 236
            ConvertTemp = 68 '0x44
            WriteScratchPad = 78
            ReadScratchPad = 190 '0xBE
            CopyScratchPad = 72
            RecallE2 = 184
            ReadPwrSuplly = 180
        End Enum

        ''' <summary>
        ''' Marks a missing reading. Any raw value equal to it, even a real count of 2730, is
        ''' skipped by CalcAve and turned into 999 by ConvertTemp.
        ''' </summary>
        Const UnknownValue As Integer = 2730  '0xAAA: Impossible value for sensor reply
        ''' <summary>
        ''' Bit 11 of the raw count. When it is set the reading is negative and gets sign-extended
        ''' to 32 bits.
        ''' </summary>
        Const SignBit As Integer = 2048
        ''' <summary>
        ''' Degrees Celsius per raw count.
        ''' </summary>
        Const Resolution As Single = 0.0625

        Dim TemperatureThread As Threading.Thread = Nothing
        Dim RawData As Integer ' Stores readed raw data
        ''' <summary>
        ''' Newest reading at index 0, oldest at 7. The loop fills every slot with UnknownValue when
        ''' it starts, so empty slots stay out of the average.
        ''' </summary>
        Dim HisData(7) As Integer  ' To store historical data
        Dim m_pin As Cpu.Pin

        Public Sub New(ByVal pin As Cpu.Pin)
            m_pin = pin
            TemperatureThread = New Threading.Thread(AddressOf ReadTemperatureOneWireSensor)
            TemperatureThread.Priority = Threading.ThreadPriority.Lowest
        End Sub

        Sub Start()
            TemperatureThread.Start()
        End Sub

        Private Sub ReadTemperatureOneWireSensor()
            Dim CurDataNo As Integer
            Dim SensorReply(8) As Integer
            Dim HisDataNo As Integer
            Dim myOutputPort As OutputPort = New OutputPort(m_pin, False)
            Dim TempProbePort As OneWire = New OneWire(myOutputPort)

            CurDataNo = 0
            For i = 0 To 7
                HisData(i) = UnknownValue
            Next i

            Try
                While (True)
                    ' A failed bus transaction marks the current reading unknown but leaves the
                    ' history untouched, and the loop keeps running.
                    Try

                    TempProbePort.TouchReset()   'Reset the 1wire devices
                    TempProbePort.WriteByte(OneWireCommand.SkipRom)
                    TempProbePort.WriteByte(OneWireCommand.ConvertTemp)
                    Threading.Thread.Sleep(cnstConversionTime)  'Sleep for sensor to do conversion

                    TempProbePort.TouchReset()
                    TempProbePort.WriteByte(OneWireCommand.SkipRom)
                    TempProbePort.WriteByte(OneWireCommand.ReadScratchPad)

                    ' Nine bytes are read, but only the first two (low byte, then high byte) are
                    ' used below.
                    For i = 0 To 8
                        SensorReply(i) = TempProbePort.ReadByte()
                    Next i

                    ' Calculate raw data int1 and int2
                    If ((SensorReply(0) = 255) And (SensorReply(1) = 255) And (SensorReply(2) = 255)) Then
                        ' Three 255 bytes in a row are treated as no reply.
                        RawData = UnknownValue
                    Else
                        ' Example: bytes 145 and 1 give 145 + 256 = 401, which ConvertTemp turns
                        ' into 25.0625 °C.
                        RawData = SensorReply(0) + (SensorReply(1) * 256)
                        If (RawData And SignBit) = SignBit Then
                            ' Example: bytes 94 and 255 give 65374. Bit 11 is set, so the Or with
                            ' all-ones upper bits yields -162, which is -10.125 °C.
                            RawData = RawData Or &HFFFF0000
                        End If
                    End If

                    ' CurDataNo counts filled slots up to 8. Each existing entry moves one slot
                    ' older, and once the history is full the value at index 7 is dropped.
                    ' Example: on the third reading CurDataNo is 3, so slot 2 takes slot 1 and
                    ' slot 1 takes slot 0 before slot 0 gets the new value.
                    If CurDataNo < 8 Then CurDataNo += 1
                    If CurDataNo > 1 Then
                        For HisDataNo = CurDataNo - 1 To 1 Step -1
                            HisData(HisDataNo) = HisData(HisDataNo - 1)
                        Next
                    End If
                    HisData(0) = RawData
                    Catch ex As Exception
                        RawData = UnknownValue
                    End Try

                    Threading.Thread.Sleep(cnstSleeptime - cnstConversionTime)

                End While
            Catch ex As Exception
            End Try
        End Sub

        Private Function ConvertTemp(myData As Integer) As Single
            ' 999 is the shared unknown marker, and ConvertToFahr and CalcAve pass it through
            ' unchanged.
            If myData = UnknownValue Then Return 999.0

            Return myData * Resolution
        End Function

        Private Function ConvertToFahr(myData As Single) As Single
            ' Keeps the 999 marker as it is. Otherwise, for example, 25 °C gives 25 * 9 / 5 + 32 =
            ' 77 °F.
            If myData = 999 Then Return 999.0
            Return (myData * 9 / 5) + 32
        End Function

        ''' <summary>
        ''' Averages only the known history entries. Example: slots holding 400 and 404 plus six
        ''' unknowns give (25.0 + 25.25) / 2 = 25.125 °C. With no known entry the result is 999.
        ''' </summary>
        Private Function CalcAve() As Single
            Dim myDataIndex, myDataCount As Integer
            Dim myDataTotal As Single
            myDataCount = 0
            myDataTotal = 0
            For myDataIndex = 0 To 7
                If HisData(myDataIndex) <> UnknownValue Then
                    myDataCount += 1
                    myDataTotal += ConvertTemp(HisData(myDataIndex))
                End If
            Next
            If myDataCount > 0 Then
                CalcAve = myDataTotal / myDataCount
            Else
                CalcAve = 999 ' unknown temperature
            End If
        End Function

        Public ReadOnly Property Raw() As Integer
            Get
                Return RawData
            End Get
        End Property

        Public ReadOnly Property NowCelcius() As Single
            Get
                Return ConvertTemp(RawData)
            End Get
        End Property

        Public ReadOnly Property NowFahr() As Single
            Get
                Return ConvertToFahr(ConvertTemp(RawData))
            End Get
        End Property

        Public ReadOnly Property AveCelcius() As Single
            Get
                Return CalcAve()
            End Get
        End Property

        Public ReadOnly Property AveFahr() As Single
            Get
                Return ConvertToFahr(CalcAve())
            End Get
        End Property

    End Class

End Namespace
