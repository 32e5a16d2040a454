''' <summary>
''' One field value tagged with its provider, its stream number and a timestamp.
''' </summary>
Public Structure StreamContent
    Public Provider As Providers
    Public TimeStamp As Long
    Public Stream As Integer
    Public Field As String
    Public Content As String
End Structure
