Imports ReconciliationPluginUI.Initialization

Public Class SchemaTests
	<Fact>
	Public Sub RevisionsCreateTheSchemaOnANewDatabaseAndApplyNoneTheSecondTime()
		Dim session = NewSession()
		Dim databaseAccess = New ReDataBaseAccess(session.RegRoot)
		Dim revisions = New Revisions(databaseAccess, New ProgressUpdater(New ReconciliationPluginUI.Dashboard(session)))
		revisions.RunLatestRevisions()
		Assert.Equal(8, CInt(databaseAccess.ExecuteScalar("SELECT DatabaseSchema FROM dbo.Recon_GiftEventsVersion")))
		revisions.RunLatestRevisions()
		Assert.Equal(8, CInt(databaseAccess.ExecuteScalar("SELECT DatabaseSchema FROM dbo.Recon_GiftEventsVersion")))
	End Sub
End Class
