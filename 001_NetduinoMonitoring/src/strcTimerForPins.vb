' Holds the switching schedule for one output pin: the on and off date-times, the switch moments
' as Long values, the selected days, and the pin's OutputPort. The hardware namespace is imported
' for that OutputPort.
Imports Microsoft.SPOT.Hardware

Public Structure strcTimerForPins
	Public DateTimeOn As DateTime
	Public DateTimeOff As DateTime
	Public TimerTriState As Integer
	Public PIN As String
	Public ListIndex As String
	Public PinDefinition As String
    Public SelectedDays As String
    Public SwitchMomentON As Long
    Public SwitchMomentOFF As Long
	Public PinOutputPort As OutputPort
End Structure
