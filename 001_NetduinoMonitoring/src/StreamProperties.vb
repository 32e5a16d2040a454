''' <summary>
''' Settings for one output stream: provider, API key, feed or system ID, send interval, and the
''' next send moment stored in ticks.
''' </summary>
Public Structure StreamProperties
    Public Provider As Providers ' 0-cosm 1-PVOutput,  2-ThingSpeak
    Public TimeStamp As Long
    Public Stream As Integer
    Public Write As Boolean
    Public APIKey As String
    Public Feed_SystemID As String
    Public Interval As Integer
    Public NextTimeSendInTicks As Long
    Public PinOnWrite As String
End Structure
