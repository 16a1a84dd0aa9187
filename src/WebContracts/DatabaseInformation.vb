Namespace WebContracts
	''' <summary>
	''' The row of Recon_GiftEventsVersion, in the order of LoadInformationFields.
	''' </summary>
	Friend Class DatabaseInformation
		Public Property CurrentVersion As Integer
		Public Property VersionToUpload As Integer
		Public Property LastUpdate As DateTime?
		Public Property TenantId As String
		Public Property PluginUserName As String
		Public Property PluginPassword As String
		Public Property DatabaseId As String
	End Class
End Namespace
