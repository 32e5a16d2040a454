''' <summary>
''' Today's totals for electricity, gas and solar, as single-precision values.
''' </summary>
Public Structure strcP1Historic
    Public ElectraToday As Single
    Public GasToday As Single
    Public SolarToday As Single
End Structure
