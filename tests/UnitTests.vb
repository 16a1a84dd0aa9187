Imports System.Windows.Forms
Imports ReconciliationPluginBase
Imports ReconciliationPluginUI
Imports ReconciliationPluginUI.Initialization

Public Class UnitTests
	<Fact>
	Public Sub ProgressUpdaterGivesEachJobItsShareOfTheBar()
		Dim dashboard As New Dashboard(Nothing)
		Dim progress As New ProgressUpdater(dashboard)
		progress.BeginJob("Updating schema.", 10)
		progress.BeginJob("Synchronizing transactions.", 90)
		' Jobs are weighted 10 and 90. Beginning the second job counts the first as done, so the
		' bar shows 10 plus half of 90, which is 55.
		progress.ProgressJob(50)
		Assert.Equal(55, dashboard.Controls.OfType(Of ProgressBar)().Single().Value)
	End Sub

	<Fact>
	Public Sub StringCipherGivesBackThePasswordFromATextThatFitsItsColumn()
		Dim password = Guid.NewGuid().ToString()
		Dim stored = StringCipher.Encrypt(password, StringCipher.Password())
		' A 36-character GUID text must encrypt to between 37 and 128 characters and decrypt back
		' to the same text.
		Assert.InRange(stored.Length, 37, 128)
		Assert.Equal(password, StringCipher.Decrypt(stored, StringCipher.Password()))
	End Sub
End Class
