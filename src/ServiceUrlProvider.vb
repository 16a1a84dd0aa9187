''' <summary>
''' The reconciliation service's base address, from the host program's appSettings.
''' </summary>
Friend Class ServiceUrlProvider
	Public Shared Function GetApiUrl() As String
		Return ConfigurationManager.AppSettings("ReconciliationServiceUrl").TrimEnd("/"c)
	End Function
End Class
