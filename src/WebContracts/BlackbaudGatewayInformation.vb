Namespace WebContracts
	''' <summary>
	''' The merchant-gateway account that the host holds in its general information.
	''' </summary>
	Friend Class BlackbaudGatewayInformation
		Public Property UserName As String
		Public Property Password As String
		Public Property ReDatabaseSerialNumber As String
	End Class
End Namespace
