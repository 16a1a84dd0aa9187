Namespace WebContracts
	''' <summary>
	''' A user group that the service holds for the tenant, as GET plugingroups returns it.
	''' </summary>
	Friend Class PluginGroupAccessInformation
		Public Property Id As String
		Public Property Name As String
	End Class
End Namespace
