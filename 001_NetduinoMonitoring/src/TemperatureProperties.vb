''' <summary>
''' One temperature sensor: its pin, its sensor type and its last reading, kept as text.
''' </summary>
Public Structure TemperatureProperties
    Public ID As Integer
    Public Operate As Boolean      ' 0
    Public PIN As String           ' 1
    Public Type As TemperatureType ' 2
    Public Temperature As String   ' 3
End Structure
