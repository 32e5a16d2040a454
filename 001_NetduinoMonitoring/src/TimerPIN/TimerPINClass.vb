' Drives timed output pins from the schedule held in MainClassReadoutP1Poort. Every five seconds a
' background loop walks TimerPINS and writes each entry's port in TimerOutputPoorts. TimerTriState
' 0 forces a port on, 1 forces it off, and any other value follows stored on and off moments in
' ticks. SwitchingMoment fills in those moments for entries with TimerTriState 2. It runs once
' before the loop and again whenever the calendar day changes, so entries with selected days
' always carry today's date with their configured time of day.
Imports System.Threading
Imports System
Imports Microsoft.SPOT.Hardware

Namespace TimerPIN
    Public Class TimerPINClass
        Dim TimerPinsThread As Threading.Thread = Nothing
        ''' <summary>
        ''' Indexed by DayOfWeek, with Sunday as 0, to get the code that is searched for in
        ''' SelectedDays.
        ''' </summary>
        Dim _days() As String = {"su", "mo", "tu", "we", "th", "fr", "sa"}

        Public Sub New()
            ' The constructor only prepares the thread. Start must be called once, and IsAlive
            ' reports whether the loop thread is still running.
            TimerPinsThread = New Threading.Thread(AddressOf SwitchTimerPins)
            TimerPinsThread.Priority = ThreadPriority.Lowest
        End Sub

        ' Start te klasse instantie
        Sub Start()
            TimerPinsThread.Start()
        End Sub

        Function IsAlive() As Boolean
            Return TimerPinsThread.IsAlive
        End Function

        Private Sub SwitchTimerPins()
            Dim comparisonStartDateTicts, comparisonStartTime As Long
            Dim datecurrenttime As Date
            comparisonStartDateTicts = (New Date(Date.Now.AddDays(1).Year, Date.Now.AddDays(1).Month, Date.Now.AddDays(1).Day)).Ticks
            comparisonStartTime = 0
            'Handle Next Day
            Static _day As Integer = Date.Now.Day
            'Handle days and moments of switching
            SwitchingMoment()
            ' will loop everlasting.
            While (True)
                ' The time is read once per pass, so every pin in that pass is judged against the
                ' same moment.
                datecurrenttime = Date.Now
                ' Each entry has its own Try, so an entry that throws only prints its error and
                ' the remaining entries are still handled.
                For index = 0 To MainClassReadoutP1Poort.TimerPINS.Length - 1
                    'werken met try catch is fout, moet eigenlijk een controleproces zijn (van array)
                    ' aargh voor het gemak even met try catch
                    Try
                        ' The comparison is in Ticks.
                        If MainClassReadoutP1Poort.TimerPINS(index).SelectedDays <> "" Then
                            ' This check runs before TimerTriState is looked at, so an entry with
                            ' days set is switched off on any other day, even when it is forced
                            ' on. IndexOf matches the code anywhere in the string.
                            If MainClassReadoutP1Poort.TimerPINS(index).SelectedDays.IndexOf(_days(datecurrenttime.DayOfWeek)) = -1 Then
                                MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(False)
                                Continue For
                            End If
                        End If
                        ' States 0 and 1 override the schedule; only the branches below use the
                        ' stored moments.
                        If MainClassReadoutP1Poort.TimerPINS(index).TimerTriState = 0 Then
                            MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(True)
                        ElseIf MainClassReadoutP1Poort.TimerPINS(index).TimerTriState = 1 Then
                            MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(False)
                        ElseIf MainClassReadoutP1Poort.TimerPINS(index).SelectedDays.IndexOf(_days(datecurrenttime.DayOfWeek)) > -1 Then
                            ' via -1 is er een onderscheid tussen wat je NIET wilt hebben. 0 is geldig als index lees: zondag.
                            If (MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON < MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                ' Window inside one day. Example: with ON at 07:00 and OFF at
                                ' 22:00 today, the port goes on at 12:00 and the block below turns
                                ' it off at 22:05. Before 07:00 nothing is written, so the port
                                ' keeps its previous state.
                                If (datecurrenttime.Ticks > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON And datecurrenttime.Ticks < MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                    MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(True)
                                End If
                            ElseIf (MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                If (datecurrenttime.Ticks > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF And datecurrenttime.Ticks > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON) Then
                                    MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(True)
                                End If
                            End If
                            If (MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON < MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                If (datecurrenttime.Ticks > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                    MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(False)
                                End If
                            ElseIf (MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                ' When ON lies after OFF, the span from OFF to ON is the off
                                ' period.
                                If (datecurrenttime.Ticks > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF And datecurrenttime.Ticks < MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON) Then
                                    MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(False)
                                End If
                            End If
                        Else
                            ' kan eigenlijk onderdeel gemaakt worden van bovenstaand.
                            If (datecurrenttime.Ticks > MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON And datecurrenttime.Ticks < MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF) Then
                                ' Only reached when SelectedDays is empty, so the moments are full
                                ' date-times taken from DateTimeOn and DateTimeOff. Outside that
                                ' single span the port is written off on every pass.
                                MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(True)
                            Else
                                MainClassReadoutP1Poort.TimerOutputPoorts(MainClassReadoutP1Poort.TimerPINS(index).PIN).Write(False)
                            End If
                        End If
                    Catch ex As Exception
                        Debug.Print("error bericht" & ex.ToString)
                    End Try
                Next

                ' _day is Static and survives across passes. A change in Date.Now.Day triggers a
                ' recomputation of today's moments before the next pass.
                If _day <> Date.Now.Day Then
                    _day = Date.Now.Day
                    'Handle days and moments of switching
                    SwitchingMoment()
                End If

                Threading.Thread.Sleep(5000) ' kies een niet deelbar getal door 9
            End While
        End Sub


        ' Calculates the switching moments (in Ticks) of the timer pins for the current day.
        Public Sub SwitchingMoment()
            ' The date is read once, so every entry is placed on the same day.
            Dim VDateTime As Date = Date.Now


            ' A single Try covers the whole loop. If one entry throws, the entries after it keep
            ' their previous moments.
            Try
                ' Only entries with TimerTriState 2 get new moments; all others keep whatever
                ' SwitchMomentON and SwitchMomentOFF already held.
                For index = 0 To MainClassReadoutP1Poort.TimerPINS.Length - 1
                    'Extract the day in order to calculate the time for the day itself.
                    If MainClassReadoutP1Poort.TimerPINS(index).TimerTriState = 2 Then
                        ' Without selected days the configured DateTimeOn is used whole, so the
                        ' entry switches only within that one dated span. With selected days, only
                        ' its hour, minute and second are kept and placed on today's date.
                        If MainClassReadoutP1Poort.TimerPINS(index).SelectedDays = "" Then
                            MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON = MainClassReadoutP1Poort.TimerPINS(index).DateTimeOn.Ticks
                        Else
                            MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON = (New Date(VDateTime.Year, VDateTime.Month, VDateTime.Day, MainClassReadoutP1Poort.TimerPINS(index).DateTimeOn.Hour, MainClassReadoutP1Poort.TimerPINS(index).DateTimeOn.Minute, MainClassReadoutP1Poort.TimerPINS(index).DateTimeOn.Second)).Ticks
                            Debug.Print("ON  " & MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentON.ToString)
                        End If
                        If MainClassReadoutP1Poort.TimerPINS(index).SelectedDays = "" Then
                            ' DateTimeOff follows the same rule as DateTimeOn above.
                            MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF = MainClassReadoutP1Poort.TimerPINS(index).DateTimeOff.Ticks
                        Else
                            MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF = (New Date(VDateTime.Year, VDateTime.Month, VDateTime.Day, MainClassReadoutP1Poort.TimerPINS(index).DateTimeOff.Hour, MainClassReadoutP1Poort.TimerPINS(index).DateTimeOff.Minute, MainClassReadoutP1Poort.TimerPINS(index).DateTimeOff.Second)).Ticks
                            Debug.Print("OFF  " & MainClassReadoutP1Poort.TimerPINS(index).SwitchMomentOFF.ToString)
                        End If

                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
