''' <summary>
''' Settings for one IC74HC585 entry: an ID, an active flag and its data, clock and latch pin names.
''' </summary>
Public Structure IC74HC585sProperties
    Public ID As Integer
    Public Operate As Boolean      ' 0
    Public PinData As String  ' 1
    Public PinClock As String  ' 2
    Public PinLatch As String  ' 3
End Structure
