Imports System.Configuration
Imports ReconciliationPluginUI.Initialization

''' <summary>
''' The SQL Server and web service stand-ins, started once for all tests; each test takes a new
''' database of its own.
''' </summary>
Module StandIns
	''' <summary>
	''' Lazy starts both servers on first use and only once per test run, so every test class shares
	''' them.
	''' </summary>
	Private ReadOnly Started As New Lazy(Of Tuple(Of SqlServerStandIn, ServiceStandIn))(
		Function()
			Dim settings = ConfigurationManager.AppSettings
			' Port 0 leaves the port choice to SqlServerStandIn; NewSession reads the chosen port
			' back from Port.
			Dim database As New SqlServerStandIn(settings("SqlAddress"), 0, IO.Path.Combine(IO.Path.GetTempPath(), "recon-tests"))
			database.Start()
			Dim service As New ServiceStandIn(settings("ReconciliationServiceUrl"), settings("PluginUser"), settings("PluginPassword"), settings("EnrollingSerialNumbers").Split(","c))
			service.Start()
			Return Tuple.Create(database, service)
		End Function)

	Public ReadOnly Property Service As ServiceStandIn
		Get
			Return Started.Value.Item2
		End Get
	End Property

	Public Function NewSession() As SessionContext
		Dim name = "test" + Guid.NewGuid().ToString("N")
		' The unique name serves both as the registry subkey under Software\ReconciliationTests
		' and as the database name, so no two tests share a database. The server is given in SQL
		' Server's "address,port" form.
		Return New SessionContext("Software\ReconciliationTests\" + name, ConfigurationManager.AppSettings("SqlAddress") & "," & Started.Value.Item1.Port, name)
	End Function

	Public Sub BackUpAndRestore(ByVal databaseAccess As ReDataBaseAccess)
		Dim name = databaseAccess.ExecuteScalar("SELECT DB_NAME()")
		Dim backup = IO.Path.GetTempFileName()
		' The database is backed up to a temporary file and then restored over itself, which gives
		' it a new create date.
		databaseAccess.ExecuteNonQuery("BACKUP DATABASE [" & name & "] TO DISK = N'" & backup & "'", 60)
		databaseAccess.ExecuteNonQuery("RESTORE DATABASE [" & name & "] FROM DISK = N'" & backup & "'", 60)
	End Sub
End Module
