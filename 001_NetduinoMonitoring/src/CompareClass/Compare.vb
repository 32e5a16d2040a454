' Runs a low-priority background loop that walks the shared rules in
' MainClassReadoutP1Poort.CompareValues every five seconds and drives an output from each active
' rule. New only creates the thread. Start must then be called once to launch it. For each rule,
' the field value is read through GetContent and compared with either a fixed value or a second
' field. SendToPin writes the result to a board pin or to an IC74HC585 output. Board pin ports are
' created on first use and kept in PinPorts, so later passes reuse the same port object.
Imports System.Threading
Imports Microsoft.SPOT
Imports Microsoft.SPOT.Hardware

Namespace CompareClass

	Public Class Compare

		Dim CompareThread As Thread = Nothing
		Dim PinPorts As New System.Collections.Hashtable ' One port a board pin, reused on every pass

		Public Sub New()
			' The thread is created here but not started, and a thread object cannot be restarted,
			' so Start should be called only once.
			CompareThread = New Thread(AddressOf Me.Compare_Values)
			CompareThread.Priority = ThreadPriority.Lowest
		End Sub

		Public Sub Start()
			CompareThread.Start()

		End Sub


		Private Sub Compare_Values()

			While True
				' compare values 


				Debug.Print("compare loop")
				' Array compare values
				' PIN port number
				' PIN on condition
				' Field IF 
				' field operator
				' compare value 
				' [or comparefield


				Debug.Print(MainClassReadoutP1Poort.CompareValues.Length.ToString)
				For i As Integer = 0 To MainClassReadoutP1Poort.CompareValues.Length - 1


					If MainClassReadoutP1Poort.CompareValues(i).Operate Then
						' Reads the value of the rule's field as a Single.
						Dim FieldContentIF As Single = MainClassReadoutP1Poort.GetContent(MainClassReadoutP1Poort.CompareValues(i).FieldIF, "", Providers.Cosm)

						Debug.Print(FieldContentIF.ToString)

						Dim fCompareValue As Single
						' A non-zero Comparevalue is used directly as the threshold; zero means
						' the threshold is read from CompareField instead.
						If MainClassReadoutP1Poort.CompareValues(i).Comparevalue <> 0.0F Then
							'compare value filled
							fCompareValue = MainClassReadoutP1Poort.CompareValues(i).Comparevalue
						Else
							'get compare value from field
							fCompareValue = MainClassReadoutP1Poort.GetContent(MainClassReadoutP1Poort.CompareValues(i).CompareField, "", Providers.Cosm)
						End If

						'compare 
						If MainClassReadoutP1Poort.CompareValues(i).FieldOperator = ">" Then
							'greater
							Debug.Print("compare > loop")
							' The pin is written true when the comparison result equals PinON; for
							' example, with PinON False and 12 > 10 the pin is written False. Any
							' operator other than ">" is treated as "<".
							SendToPin(MainClassReadoutP1Poort.CompareValues(i).PIN, MainClassReadoutP1Poort.CompareValues(i).PinON = (FieldContentIF > fCompareValue))
						Else
							'smaler
							SendToPin(MainClassReadoutP1Poort.CompareValues(i).PIN, MainClassReadoutP1Poort.CompareValues(i).PinON = (FieldContentIF < fCompareValue))
						End If
					End If
				Next
				' Pause five seconds between passes over the rules.
				Thread.Sleep(5000)
			End While


		End Sub

		Private Sub SendToPin(ByVal strPIN As String, ByVal action As Boolean)
			Debug.Print("compare sendtopin")

			' A name containing "D" takes the digits after its first character as the pin index,
			' e.g. "D5" gives 5; this check runs before the "IC" one.
			If strPIN.IndexOf("D") > -1 Then
				Dim intPin As Integer = CInt(strPIN.Substring(1))
				' Ports are keyed by pin index and start low (False) when first created.
				If PinPorts(intPin) Is Nothing Then PinPorts(intPin) = New OutputPort(MainClassReadoutP1Poort.NetduinoPins(intPin), False)
				Dim POut As OutputPort = PinPorts(intPin)
				POut.Write(action)
			ElseIf strPIN.IndexOf("IC") > -1 Then
				Debug.Print("IC  " + strPIN.Substring(strPIN.IndexOf("(") + 1, 1))
				Debug.Print("Q " + strPIN.Substring(strPIN.IndexOf("Q") + 1, 1))
				' Chip and output are each a single digit: the character after "(" and the
				' character after "Q", so "IC(1)Q3" writes output 3 of chip 1.
				MainClassReadoutP1Poort.IC74HC585(CType(strPIN.Substring(strPIN.IndexOf("(") + 1, 1), Integer)).Write(CInt(strPIN.Substring(strPIN.IndexOf("Q") + 1, 1)), action)
			End If
		End Sub

	End Class

End Namespace
