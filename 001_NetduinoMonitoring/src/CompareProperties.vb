''' <summary>
''' One compare rule: when active, the FieldIF value is compared with a fixed value or with
''' CompareField, and PIN is switched on the result.
''' </summary>
Public Structure CompareProperties
    Public Operate As Boolean      ' 0
    Public FieldIF As String  ' 1
    Public FieldOperator As String  ' 2 < or >
    Public Comparevalue As Single ' 3
    Public CompareField As String ' 4
    Public PIN As String  ' 5
    Public PinON As Boolean  ' 6 on when true
End Structure
