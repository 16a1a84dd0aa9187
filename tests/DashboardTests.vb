Imports System.Threading
Imports System.Windows.Forms
Imports ReconciliationPluginBase
Imports ReconciliationPluginUI
Imports ReconciliationPluginUI.Initialization

''' <summary>
''' Each test shows Dashboard controls against a fresh database and the ServiceStandIn, then judges
''' the outcome by the label text and progress bar value each dashboard ends on.
''' </summary>
Public Class DashboardTests
	' Shows each Dashboard as the host does, and pumps messages until the runs let go of the mutex.
	Private Shared Function Run(ByVal ParamArray sessions As SessionContext()) As String()
		' One dashboard is built per session passed, so giving the same session twice gives two
		' dashboards on one database, which ASecondRunWhileOneRunsIsSkipped relies on.
		Dim dashboards = sessions.Select(Function(session) New Dashboard(session)).ToList()
		For Each dashboard In dashboards
			Dim window As New Form
			window.Controls.Add(dashboard)
			window.Show()
		Next
		' The mutex is opened without initial ownership, so the test only waits on the name the
		' dashboards' runs hold while working.
		Using runs As New Mutex(False, "re7_reconciliation_plugin_sync")
			Dim started = DateTime.Now.AddSeconds(0.3)
			' For the first 0.3 seconds the loop only pumps messages, giving the runs time to take
			' the mutex. After that, WaitOne(10) polls every 10 ms while DoEvents lets the
			' dashboards' UI work go on.
			While DateTime.Now < started OrElse Not runs.WaitOne(10)
				Application.DoEvents()
			End While
			' The wait succeeded, so the test now owns the mutex and must release it before
			' disposal, or a later wait would find it abandoned.
			runs.ReleaseMutex()
		End Using
		' Each result reads "label text, space, bar value", e.g. "Completed 100". Single throws if
		' a dashboard has other than exactly one Label or ProgressBar.
		Return dashboards.Select(Function(dashboard) dashboard.Controls.OfType(Of Label)().Single().Text & " " & dashboard.Controls.OfType(Of ProgressBar)().Single().Value).ToArray()
	End Function

	''' <summary>
	''' Loads example.sql into a new session's database and asserts that one run completes. The
	''' ByRef hands back the access object so callers can query the same database afterwards.
	''' </summary>
	Private Shared Function Host(ByRef databaseAccess As ReDataBaseAccess) As SessionContext
		Dim session = NewSession()
		databaseAccess = New ReDataBaseAccess(session.RegRoot)
		databaseAccess.ExecuteNonQuery(IO.File.ReadAllText("example.sql"), 60)
		Assert.Equal({"Completed 100"}, Run(session))
		Return session
	End Function

	Private Shared Function Version(ByVal databaseAccess As ReDataBaseAccess, ByVal column As String) As Object
		' The column text is spliced into the SQL, so callers can pass expressions such as the
		' CAST used for TenantId.
		Return databaseAccess.ExecuteScalar("SELECT " + column + " FROM dbo.Recon_GiftEventsVersion")
	End Function

	<Fact>
	Public Sub TheFirstRunUploadsAllCardGiftsAndTheNextOnlyWhatChanged()
		Dim databaseAccess As ReDataBaseAccess = Nothing
		Dim session = Host(databaseAccess)
		Dim account = Version(databaseAccess, "PluginUserName")
		Dim lastUpdate = CDate(Version(databaseAccess, "LastUpdate"))
		' The password column holds ciphertext (AFailureIsShownAndNothingAdvances writes it with
		' StringCipher.Encrypt), so it must not parse as a GUID.
		Assert.False(Guid.TryParse(CStr(Version(databaseAccess, "PluginPassword")), Nothing))
		Dim orders = Service.Stored(CStr(Version(databaseAccess, "CAST(TenantId AS nvarchar(36))")), "orders")
		' The service holds one order per gift in example.sql, keyed "1" and "2".
		Assert.Equal({"1", "2"}, orders.Keys)

		databaseAccess.ExecuteNonQuery("UPDATE dbo.GIFT SET AMOUNT = 30 WHERE ID = 1; DELETE FROM dbo.GIFT WHERE ID = 2", 60)
		' Clearing order 1 makes the later Amount check prove that the second run uploaded gift 1
		' again.
		orders("1") = Nothing
		Assert.Equal({"Completed 100"}, Run(session))
		Assert.Equal(account, Version(databaseAccess, "PluginUserName"))
		Assert.Equal({"1"}, orders.Keys)
		Assert.Equal(30, CDec(orders("1")("Amount")))
		' The second run advances VersionToUpload from 1 to 2, whereas the failing and restored
		' cases leave it at 1.
		Assert.Equal(2, Version(databaseAccess, "VersionToUpload"))
		Assert.True(CDate(Version(databaseAccess, "LastUpdate")) > lastUpdate)
	End Sub

	<Fact>
	Public Sub WithoutAGatewayUserNameTheSchemaIsLeftAlone()
		Dim session = NewSession()
		' Unlike Host, no example.sql is loaded, so the run stops at "Initializing 0" and creates
		' no object named Recon-anything.
		Assert.Equal({"Initializing 0"}, Run(session))
		Assert.Equal(0, New ReDataBaseAccess(session.RegRoot).ExecuteScalar("SELECT COUNT(*) FROM sysobjects WHERE name LIKE 'Recon%'"))
	End Sub

	<Fact>
	Public Sub ARestoredDatabaseIsShownDisconnectedAndNothingIsUploaded()
		Dim databaseAccess As ReDataBaseAccess = Nothing
		Dim session = Host(databaseAccess)
		' The restore comes after a completed first run, so the gift change made afterwards must
		' not reach the service.
		BackUpAndRestore(databaseAccess)
		databaseAccess.ExecuteNonQuery("UPDATE dbo.GIFT SET AMOUNT = 30 WHERE ID = 1", 60)
		Assert.Equal({"Database disconnected 0"}, Run(session))
		Assert.Equal(1, Version(databaseAccess, "VersionToUpload"))
	End Sub

	<Fact>
	Public Sub AFailureIsShownAndNothingAdvances()
		Dim databaseAccess As ReDataBaseAccess = Nothing
		Dim session = Host(databaseAccess)
		' Replacing the stored password with the ciphertext of "wrong" makes login fail with the
		' same message form that ServiceTests checks.
		databaseAccess.ExecuteNonQuery("UPDATE dbo.Recon_GiftEventsVersion SET PluginPassword = N'" + StringCipher.Encrypt("wrong", StringCipher.Password()) + "'", 60)
		Assert.Equal({"Cannot get access token for plugin account 0"}, Run(session))
		Assert.Equal(1, Version(databaseAccess, "VersionToUpload"))
	End Sub

	<Fact>
	Public Sub ASecondRunWhileOneRunsIsSkipped()
		Dim databaseAccess As ReDataBaseAccess = Nothing
		Dim session = Host(databaseAccess)
		' The statuses are sorted because which dashboard gets the mutex first is not fixed; the
		' one that loses stays at "Initializing 0".
		Assert.Equal({"Completed 100", "Initializing 0"}, Run(session, session).OrderBy(Function(status) status))
	End Sub
End Class
