''' <summary>
''' Pulse count, current watts and a temperature reading for one meter.
''' </summary>
Public Structure strcSOpulseMeter
	Public intPulseCount As Integer
	Public intWattNow As Integer
	Public sglTemperature As Single
End Structure
