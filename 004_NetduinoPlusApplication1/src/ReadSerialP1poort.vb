' Reads smart-meter telegrams from the second serial port on a low-priority background thread and
' parses their readings into the shared MainClassReadoutP1Poort state. Start launches the thread.
' StartReadP1poort collects characters up to a '!' terminator and publishes the raw text in
' sbTelegram under a lock. It then passes that text to DecodeTelegram, which fills p1Now and, on
' its first successful pass, seeds P1Historic. The reader loop also reboots the device when the
' calendar day changes.
Imports System
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware
Imports System.IO.Ports
Imports SecretLabs.NETMF.Hardware.NetduinoPlus
Imports System.Text

Public Class ReadSerialP1poort

    ''' <summary>
    ''' The thread runs only after Start is called, and Start may be called just once because a
    ''' thread cannot be started twice.
    ''' </summary>
    Dim readerThread As New Threading.Thread(AddressOf StartReadP1poort)

    Public Sub New()

        readerThread.Priority = Threading.ThreadPriority.Lowest

    End Sub

    Public Sub Start()

        Me.readerThread.Start()

    End Sub


    Private Sub StartReadP1poort()

        ' we will assume that the buffer will not exceed the max length

        Dim intByte As Integer
        Dim sbTemp As New StringBuilder

        intByte = 0

        ' Create Port object
        Dim SerialP1port As New SerialPort(SerialPorts.COM2, 9600, Parity.Even, 7, StopBits.One)
        ' The port is set to 9600 baud, even parity, 7 data bits and one stop bit. Open sits
        ' outside the Try, so a failure here ends the thread.
        SerialP1port.Open()

        While (True)

            Try

                If SerialP1port.BytesToRead > 0 Then

                    sbTemp.Clear()
                    ' Get Characters
                    While SerialP1port.CanRead AndAlso intByte <> Asc("!") AndAlso sbTemp.Length < 600 '33
                        ' Keeps only the low seven bits, matching the 7-bit data setting.
                        intByte = SerialP1port.ReadByte And &H7F
                        sbTemp.Append(ChrW(intByte))
                    End While
                    SerialP1port.Flush()

                    If intByte = Asc("!") Then
                        SyncLock MainClassReadoutP1Poort.sbTelegram
                            MainClassReadoutP1Poort.sbTelegram.Clear()
                            MainClassReadoutP1Poort.sbTelegram.Append(sbTemp.ToString)
                        End SyncLock
                        ' intByte carries over between passes, so it is reset here; otherwise the
                        ' next inner loop would stop at once on the old '!'.
                        intByte = 0

                        DecodeTelegram(MainClassReadoutP1Poort.sbTelegram.ToString)

                        System.Threading.Thread.Sleep(8000)
                        Debug.Print("telegram Received: " + DateTime.Now.ToString())
                    End If


                End If
            Catch ex As Exception

            End Try

            ' The Static initializer runs once and stores the day of the first pass. When the date
            ' rolls over, for example from 14 to 15, the device reboots.
            Static predeterminedDay As Integer = Date.Now.Day
            If predeterminedDay <> Date.Now.Day Then
                PowerState.RebootDevice(False)
            End If

        End While

    End Sub

    Private Sub DecodeTelegram(ByVal strTelegram As String)

        ' Markers are indexed by eP1 value, so their order must match the enum from
        ' ConsumedElectricityLowTariff to ConsumedGas.
        Dim strPostFix() As String = {":1.8.1(", ":1.8.2(", ":2.8.1(", ":2.8.2(", "6.14.0(", ":1.7.0(", ":2.7.0(", ")(m3)"}
        Dim strValue As String = ""
        Dim intEndPos As Integer = 0
        Dim nIndex As Integer = 0
        Static blnFirstTime As Boolean = False

        Try
            ' Each search starts 5 characters past the previous match, so the markers must appear
            ' in array order. The first search starts at 5, and after a miss nIndex is -1, so the
            ' next search restarts at 4.
            For location As eP1 = eP1.ConsumedElectricityLowTariff To eP1.ConsumedGas

                ' Find the start of value
                nIndex = strTelegram.IndexOf(strPostFix(location), nIndex + 5)
                If nIndex <> -1 Then

                    ' Extract substring starting at value position
                    strValue = strTelegram.Substring(nIndex + strPostFix(location).Length)

                    ' get end index
                    Select Case location
                        ' For gas, the value is the next parenthesised group after the marker: a
                        ' remainder of (00123.456) yields 00123.456.
                        Case eP1.ConsumedGas
                            ' searching the end of the value
                            intEndPos = strValue.IndexOf("(")
                            If intEndPos <> -1 Then
                                strValue = strValue.Substring(intEndPos + "(".Length)

                                intEndPos = strValue.IndexOf(")")
                                If intEndPos <> -1 Then
                                    MainClassReadoutP1Poort.p1Now.ConsumedGas = strValue.Substring(0, intEndPos)

                                End If
                            End If
                        Case eP1.CurrentElectricityTariff
                            intEndPos = strValue.IndexOf(")")
                            If intEndPos <> -1 Then
                                ' A tariff of 1 maps to low; any other number maps to high. A
                                ' non-numeric value throws, which ends the whole parse for this
                                ' telegram.
                                MainClassReadoutP1Poort.p1Now.CurrentElectricityTariff = If(CInt(strValue.Substring(0, intEndPos)) = 1, ElectricityTariff.Low, ElectricityTariff.High)
                            End If
                        ' Instantaneous power ends at "*kW)" in any letter case, so 01.193*kW)
                        ' yields 01.193, stored as text.
                        Case eP1.CurrentPowerConsumption, eP1.CurrentSolarDelivery
                            intEndPos = strValue.ToLower.IndexOf("*kw)")
                            If intEndPos <> -1 Then
                                strValue = strValue.Substring(0, intEndPos)

                                Select Case location
                                    Case eP1.CurrentSolarDelivery
                                        MainClassReadoutP1Poort.p1Now.CurrentSolarDelivery = strValue
                                    Case Else
                                        MainClassReadoutP1Poort.p1Now.CurrentPowerConsumption = strValue
                                End Select
                            End If
                        ' The four cumulative registers end at "*kWh)": 001234.567*kWh) yields
                        ' 001234.567.
                        Case Else
                            intEndPos = strValue.ToLower.IndexOf("*kwh)")
                            If intEndPos <> -1 Then
                                strValue = strValue.Substring(0, intEndPos)

                                Select Case location
                                    Case eP1.ConsumedElectricityLowTariff
                                        MainClassReadoutP1Poort.p1Now.ConsumedElectricityLowTariff = strValue
                                    Case eP1.ConsumedElectricityHighTariff
                                        MainClassReadoutP1Poort.p1Now.ConsumedElectricityHighTariff = strValue
                                    Case eP1.SolarDeliveryLowTariff
                                        MainClassReadoutP1Poort.p1Now.SolarDeliveryLowTariff = strValue
                                    Case eP1.SolarDeliveryHighTariff
                                        MainClassReadoutP1Poort.p1Now.SolarDeliveryHighTariff = strValue
                                End Select
                            End If
                    End Select
                End If

            Next

            ' This block runs once, after the first telegram that decodes without an exception.
            If blnFirstTime = False Then
                ' always initialize historic, so that we can recalculate the current usage
                blnFirstTime = True
                MainClassReadoutP1Poort.P1Historic.SolarToday = MainClassReadoutP1Poort.p1Now.SolarDeliveryHighTariff + MainClassReadoutP1Poort.p1Now.SolarDeliveryLowTariff
                MainClassReadoutP1Poort.P1Historic.ElectraToday = MainClassReadoutP1Poort.p1Now.ConsumedElectricityHighTariff + MainClassReadoutP1Poort.p1Now.ConsumedElectricityLowTariff
                MainClassReadoutP1Poort.P1Historic.GasToday = MainClassReadoutP1Poort.p1Now.ConsumedGas

                ' reinitialize pulses
                MainClassReadoutP1Poort.soPulseMeter.intPulseCount = 0
            End If
            ' This timestamp is set only when the whole parse succeeds. Any exception above skips
            ' it and the first-time seeding, while fields already assigned in this pass keep their
            ' new values.
            MainClassReadoutP1Poort.p1Now.LastTimeReceivedTelegram = DateTime.Now
        Catch ex As Exception
        End Try

    End Sub


End Class
