''' <summary>
''' Network address settings kept as text: IP, MAC, Gateway and SubSetMask.
''' </summary>
Public Structure NetworkInterfaceProperties
	Public IP As String
	Public MAC As String
	Public Gateway As String
	Public SubSetMask As String
End Structure
