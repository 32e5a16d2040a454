''' <summary>
''' Settings for one provider: API key, SID, host, send interval in seconds, feed ID and a write
''' flag.
''' </summary>
Public Structure Properties

    Public APIkey As String
    Public SID As String
    Public Host As String
    Public IntervalInSecs As Integer
    Public FeedId As String
    Public WriteToProvider As Boolean

End Structure
