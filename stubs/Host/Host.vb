' Stand-in for the host CRM program, which cannot be had here. It does the host's part and no more:
' starts the SQL Server and web service stand-ins, writes the registry values that name its
' database, runs the SQL file named on its command line there, then shows the plug-in's Dashboard.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows.Forms

Module Host
	<STAThread>
	Sub Main(ByVal args As String())
		Dim settings = ConfigurationManager.AppSettings
		Dim database As New SqlServerStandIn(settings("SqlAddress"), CInt(settings("SqlPort")), settings("DataFolder"))
		database.Start()
		Dim service As New ServiceStandIn(settings("ReconciliationServiceUrl"), settings("PluginUser"), settings("PluginPassword"), settings("EnrollingSerialNumbers").Split(","c))
		service.Start()
		Dim context As New SessionContext(settings("RegRoot"), settings("SqlAddress") & "," & database.Port, settings("Database"))
		If args.Length > 0 Then
			Using connection As New SqlConnection(context.ConnectionString)
				connection.Open()
				Call New SqlCommand(File.ReadAllText(args(0)), connection).ExecuteNonQuery()
			End Using
		End If
		Dim window As New Form With {.Text = "Host", .Width = 900, .Height = 600}
		window.Controls.Add(New ReconciliationPluginUI.Dashboard(context))
		Application.Run(window)
	End Sub

	Sub Background(ByVal work As ThreadStart)
		Call New Thread(work) With {.IsBackground = True}.Start()
	End Sub
End Module

''' <summary>
''' The host's session: the registry key that RegRoot names holds the host database's address.
''' </summary>
Public Class SessionContext
	Implements Blackbaud.PIA.RE7.BBInterfaces.IBBSessionContext
	Private ReadOnly _regRoot As String
	Public ReadOnly ConnectionString As String

	Public Sub New(ByVal regRoot As String, ByVal server As String, ByVal database As String)
		_regRoot = regRoot
		Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(regRoot)
			key.SetValue("Data Source", server)
			key.SetValue("Initial Catalog", database)
		End Using
		ConnectionString = "Data Source=" + server + ";Initial Catalog=" + database
	End Sub

	Public ReadOnly Property RegRoot As String Implements Blackbaud.PIA.RE7.BBInterfaces.IBBSessionContext.RegRoot
		Get
			Return _regRoot
		End Get
	End Property
End Class
