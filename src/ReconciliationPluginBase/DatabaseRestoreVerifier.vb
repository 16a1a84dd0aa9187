Imports ReconciliationPluginUI.Initialization

Namespace Global.ReconciliationPluginBase
	''' <summary>
	''' Tells a restored database by its create_date: the first check stores it in
	''' Recon_GiftEventsVersion.DatabaseDate, and a later date that differs means a restore.
	''' </summary>
	Public Class DatabaseRestoreVerifier
		Private ReadOnly _regRoot As String

		Public Sub New(ByVal regRoot As String)
			_regRoot = regRoot
		End Sub

		Public Function VerifyDatabaseRestored() As Boolean
			Dim databaseAccess = New ReDataBaseAccess(_regRoot)
			Const CreateDate As String = "SELECT create_date FROM sys.databases WHERE name = DB_NAME()"
			Dim stored = databaseAccess.ExecuteScalar("SELECT DatabaseDate FROM dbo.Recon_GiftEventsVersion")
			If IsDBNull(stored) Then
				databaseAccess.ExecuteNonQuery("UPDATE dbo.Recon_GiftEventsVersion SET DatabaseDate = (" + CreateDate + ")", 60)
				Return False
			End If
			Return CDate(stored) <> CDate(databaseAccess.ExecuteScalar(CreateDate))
		End Function
	End Class
End Namespace
