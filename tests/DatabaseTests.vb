Imports ReconciliationPluginBase
Imports ReconciliationPluginUI
Imports ReconciliationPluginUI.Initialization

Public Class DatabaseTests
	Private Shared Function Schema(ByVal databaseAccess As ReDataBaseAccess) As Integer
		' Progress goes to a dashboard that is never shown. The function runs all revisions and
		' returns the schema number they record.
		Dim revisions = New Revisions(databaseAccess, New ProgressUpdater(New Dashboard(Nothing)))
		revisions.RunLatestRevisions()
		Return CInt(databaseAccess.ExecuteScalar("SELECT DatabaseSchema FROM dbo.Recon_GiftEventsVersion"))
	End Function

	<Fact>
	Public Sub RevisionsCreateTheSchemaOnANewDatabaseAndApplyNoneTheSecondTime()
		Dim databaseAccess = New ReDataBaseAccess(NewSession().RegRoot)
		Assert.Equal(8, Schema(databaseAccess))
		' Running the revisions a second time on an up-to-date database leaves the recorded schema
		' at 8.
		Assert.Equal(8, Schema(databaseAccess))
	End Sub

	<Fact>
	Public Sub TheTriggerRecordsChangesOfCardGiftsOnly()
		Dim databaseAccess = New ReDataBaseAccess(NewSession().RegRoot)
		Schema(databaseAccess)
		' Gifts 1 and 2 are inserted with PAYMENT_TYPE 4 and gift 3 with 1. Only gifts 1 and 2 get
		' rows, and gift 1 still gets one for the update that sets its type to 1.
		databaseAccess.ExecuteNonQuery("INSERT INTO dbo.GIFT (ID, [TYPE], PAYMENT_TYPE) VALUES (1, 1, 4); INSERT INTO dbo.GIFT (ID, [TYPE], PAYMENT_TYPE) VALUES (2, 1, 4), (3, 1, 1); UPDATE dbo.GIFT SET AMOUNT = 5 WHERE ID = 1; UPDATE dbo.GIFT SET PAYMENT_TYPE = 1 WHERE ID = 1; DELETE FROM dbo.GIFT WHERE ID = 2", 60)
		Dim events As New List(Of String)
		Using reader = databaseAccess.CreateSqlCommand("SELECT GiftId, Operation FROM dbo.Recon_GiftEvents ORDER BY GiftId, Operation").ExecuteReader()
			While reader.Read()
				events.Add(reader(0) & ":" & reader(1))
			End While
		End Using
		' Five rows are expected: three for gift 1's insert and two updates, and two for gift 2's
		' insert and delete, ordered by GiftId then Operation.
		Assert.Equal({"1:0", "1:1", "1:3", "2:0", "2:2"}, events)
	End Sub

	<Fact>
	Public Sub ARestoreIsToldByTheDatabasesNewCreateDate()
		Dim session = NewSession()
		Dim databaseAccess = New ReDataBaseAccess(session.RegRoot)
		Schema(databaseAccess)
		Dim verifier = New DatabaseRestoreVerifier(session.RegRoot)
		Assert.False(verifier.VerifyDatabaseRestored())
		' Repeated checks without a restore both report False. Only after BackUpAndRestore gives
		' the database a new create date does the check report True.
		Assert.False(verifier.VerifyDatabaseRestored())
		BackUpAndRestore(databaseAccess)
		Assert.True(verifier.VerifyDatabaseRestored())
	End Sub
End Class
