Namespace WebContracts
	''' <summary>
	''' Holds only a name; unlike PluginGroupAccessInformation it has no Id.
	''' </summary>
	Friend Class PluginGroupInformation
		Public Property Name As String
	End Class
End Namespace
