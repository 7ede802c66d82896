Imports System.Web

Module SessionControl
	''' <summary>
	''' A Module property is shared, so one UserName value serves every request in the process.
	''' </summary>
	Property UserName As String
End Module
