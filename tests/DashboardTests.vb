Imports System.Threading
Imports System.Windows.Forms
Imports ReconciliationPluginUI
Imports ReconciliationPluginUI.Initialization

Public Class DashboardTests
	' Shows the host's window with the Dashboard, as the host does, and pumps messages until the
	' initialisation ends.
	Private Shared Function Start(ByVal session As SessionContext) As String
		Dim window As New Form
		Dim dashboard As New Dashboard(session)
		window.Controls.Add(dashboard)
		window.Show()
		Dim status = dashboard.Controls.OfType(Of Label)().Single()
		Dim deadline = DateTime.Now.AddSeconds(30)
		While DateTime.Now < deadline AndAlso (status.Text.EndsWith(".") OrElse status.Text = "Initializing")
			Application.DoEvents()
			Thread.Sleep(20)
		End While
		Dim shown = status.Text & " " & dashboard.Controls.OfType(Of ProgressBar)().Single().Value
		window.Close()
		Return shown
	End Function

	<Fact>
	Public Sub FirstRunRegistersAndUploadsAllCardGifts()
		Dim session = NewSession()
		Dim databaseAccess = New ReDataBaseAccess(session.RegRoot)
		databaseAccess.ExecuteNonQuery(IO.File.ReadAllText("example.sql"), 60)
		Assert.Equal("Completed 100", Start(session))
	End Sub
End Class
