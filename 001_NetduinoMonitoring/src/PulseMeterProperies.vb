''' <summary>
''' Settings and current pulse and watt readings for one pulse meter on pin Dpin.
''' </summary>
Public Structure PulseMeterProperies
    Public PulseCount As Integer
    Public WattNow As Integer
    Public Pulses As Integer
    Public Dpin As String
    Public Operate As Boolean
    Public ID As Integer
End Structure
