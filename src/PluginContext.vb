Imports System.Data.SqlClient
Imports ReconciliationPluginBase

''' <summary>
''' The plug-in's row of Recon_GiftEventsVersion, read on first use and then kept for the whole run,
''' so that changes made to it in memory are seen by every later reader.
''' </summary>
Friend Class PluginContext
	Private ReadOnly _databaseAccess As ReDataBaseAccess
	Private _databaseInformation As WebContracts.DatabaseInformation

	Public Sub New(ByVal databaseAccess As ReDataBaseAccess)
		_databaseAccess = databaseAccess
	End Sub

	Public ReadOnly Property DatabaseInformation As WebContracts.DatabaseInformation
		Get
			If _databaseInformation Is Nothing Then
				_databaseInformation = Load()
			End If
			Return _databaseInformation
		End Get
	End Property

	Private Function Load() As WebContracts.DatabaseInformation
		Using reader = _databaseAccess.CreateSqlCommand("SELECT CurrentVersion, VersionToUpload, LastUpdate, CAST(TenantId AS nvarchar(36)), PluginUserName, PluginPassword, DatabaseId FROM dbo.Recon_GiftEventsVersion").ExecuteReader()
			reader.Read()
			Dim information = ReadRow(Of WebContracts.DatabaseInformation)(reader, GetType(LoadInformationFields))
			If information.PluginPassword IsNot Nothing Then
				information.PluginPassword = StringCipher.Decrypt(information.PluginPassword, StringCipher.Password())
			End If
			Return information
		End Using
	End Function

	''' <summary>
	''' Reads the current row into the properties that the fields enum names, at the enum's ordinals.
	''' </summary>
	Friend Shared Function ReadRow(Of T As New)(ByVal reader As SqlDataReader, ByVal fields As Type) As T
		Dim row As New T
		For Each field In [Enum].GetValues(fields)
			GetType(T).GetProperty(field.ToString()).SetValue(row, If(reader.IsDBNull(CInt(field)), Nothing, reader(CInt(field))))
		Next
		Return row
	End Function
End Class
