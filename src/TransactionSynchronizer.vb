Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports ReconciliationPluginUI.Initialization.WebContracts

''' <summary>
''' Sends the database, the gateway account and the user groups to the service, then the card gifts:
''' all of them on the first run, later only those the gift trigger recorded since the last upload.
''' </summary>
Friend Class TransactionSynchronizer
	''' <summary>
	''' The number of gifts per PutAsync call on a first run: 250 gifts go in calls of 100, 100 and
	''' 50.
	''' </summary>
	Private Const BlockSize As Integer = 100
	' The card gifts, as the trigger in Revisions tells them, in the order of LoadFields.
	Private Const CardGifts As String = "SELECT g.AUTHORIZATION_CODE, g.BATCH_NUMBER, g.AMOUNT, g.DATE_ADDED, g.DATE_LAST_CHANGED, g.DTE, g.ID, g.[TYPE], g.USER_GIFT_ID, g.CARDHOLDER_NAME, g.CREDIT_CARD_NUMBER, r.FIRST_NAME, r.LAST_NAME, r.MIDDLE_NAME, r.ORG_NAME, r.KEY_INDICATOR, r.CONSTITUENT_ID, g.CREDIT_TYPE, g.PAYMENT_TYPE, g.BBMS_ID FROM dbo.GIFT g LEFT OUTER JOIN dbo.RECORDS r ON r.ID = g.CONSTIT_ID WHERE g.PAYMENT_TYPE IN (4,6) AND g.[TYPE] IN (1,2,3,31)"
	Private ReadOnly _dbInformation As DatabaseInformation
	Private ReadOnly _databaseAccess As ReDataBaseAccess
	Private ReadOnly _progressUpdater As ProgressUpdater
	Private ReadOnly _gatewayInformation As BlackbaudGatewayInformation
	Private ReadOnly _service As ReconciliationService

	Public Sub New(ByVal dbInformation As DatabaseInformation, ByVal databaseAccess As ReDataBaseAccess, ByVal progressUpdater As ProgressUpdater, ByVal gatewayInformation As BlackbaudGatewayInformation)
		_dbInformation = dbInformation
		_databaseAccess = databaseAccess
		_progressUpdater = progressUpdater
		_gatewayInformation = gatewayInformation
		_service = New ReconciliationService(dbInformation.TenantId)
	End Sub

	Public Sub Update()
		_service.Login("plugin account", _dbInformation.PluginUserName, _dbInformation.PluginPassword)
		_service.PutDatabase(_dbInformation)
		_service.PutBbmsAccount(_gatewayInformation)
		' Groups are matched by id as text. Only ids the service lacks are sent, so a renamed
		' group keeps its old name there.
		Dim knownGroups = _service.GetUserGroups().Select(Function(group) group.Id).ToList()
		Using reader = _databaseAccess.CreateSqlCommand("SELECT ID, NAME FROM dbo.USER_GROUPS").ExecuteReader()
			While reader.Read()
				If Not knownGroups.Contains(reader(0).ToString()) Then
					_service.PutUserGroup(reader(0).ToString(), reader.GetString(1))
				End If
			End While
		End Using
		' The setup calls take the first 10 percent of the bar, and the gifts fill 10 to 100.
		_progressUpdater.ProgressJob(10)

		' Events that the trigger stamps from here on carry the new version and wait for the next run.
		Dim uploadedVersion = _dbInformation.CurrentVersion
		' Example: with CurrentVersion 5, the row now holds 6, and events stamped from
		' VersionToUpload up to 5 are sent in this run.
		StoreVersion("UPDATE dbo.Recon_GiftEventsVersion SET CurrentVersion = @version", uploadedVersion + 1)
		' LastUpdate is written only at the end of a run without errors. A first run that fails
		' therefore uploads every gift again next time.
		If _dbInformation.LastUpdate Is Nothing Then
			UploadAllGifts()
		Else
			UploadEvents(uploadedVersion)
		End If

		' Errors throw before the second StoreVersion, so VersionToUpload and LastUpdate stay as
		' they were. The next run then sends the same events again together with newer ones.
		Dim errors = _service.FinishAsyncAndGetErrors()
		If errors.Any() Then
			Throw New InvalidOperationException(String.Join(Environment.NewLine, errors))
		End If
		' Continuing the example, VersionToUpload becomes 6, so the next run starts at the events
		' stamped 6. If the run had failed with VersionToUpload at 3, the next run would send 3
		' through 6.
		StoreVersion("UPDATE dbo.Recon_GiftEventsVersion SET VersionToUpload = @version, LastUpdate = GETDATE()", uploadedVersion + 1)
		_progressUpdater.ProgressJob(100)
	End Sub

	Public Function GetAuthorizationToken() As String
		Return _service.GetAuthorizationToken()
	End Function

	''' <summary>
	''' Every card gift is read into memory before sending. Sending stops at the next block once
	''' HasAsyncErrors is true, and Update reports the errors.
	''' </summary>
	Private Sub UploadAllGifts()
		Dim gifts = ReadGifts(_databaseAccess.CreateSqlCommand(CardGifts))
		For index = 0 To gifts.Count - 1 Step BlockSize
			If _service.HasAsyncErrors() Then
				Exit For
			End If
			_service.PutAsync(gifts.Skip(index).Take(BlockSize).ToList())
			' Progress is taken before each block. With 250 gifts, indexes 0, 100 and 200 give 10,
			' 46 and 82, and Update sets 100 at the end. With no gifts the loop does not run.
			_progressUpdater.ProgressJob(10 + 90 * index / gifts.Count)
		Next
	End Sub

	Private Sub UploadEvents(ByVal uploadedVersion As Integer)
		' The last operation of each gift wins.
		Dim operations As New Dictionary(Of Integer, Integer)
		' Both ends of the version range are included. Ordering by version and then date means the
		' dictionary keeps each gift's latest event.
		Dim command = _databaseAccess.CreateSqlCommand("SELECT GiftId, Operation FROM dbo.Recon_GiftEvents WHERE GiftEventVersion BETWEEN @from AND @to ORDER BY GiftEventVersion, [Date]")
		command.Parameters.AddWithValue("@from", _dbInformation.VersionToUpload)
		command.Parameters.AddWithValue("@to", uploadedVersion)
		Using reader = command.ExecuteReader()
			While reader.Read()
				operations(reader.GetInt32(0)) = reader.GetInt32(1)
			End While
		End Using

		Dim done = 0
		For Each operation In operations
			' Operations 2 and 3 delete the gift at the service. Any other operation re-reads the
			' gift through the card-gift filter and puts it, so a gift that no longer matches or
			' no longer exists reads no row and nothing is sent for it.
			If operation.Value = 2 OrElse operation.Value = 3 Then
				_service.DeleteGift(operation.Key.ToString())
			Else
				Dim giftCommand = _databaseAccess.CreateSqlCommand(CardGifts + " AND g.ID = @id")
				giftCommand.Parameters.AddWithValue("@id", operation.Key)
				For Each gift In ReadGifts(giftCommand)
					_service.Put(gift.Id.ToString(), gift)
				Next
			End If
			done += 1
			' Example: four gifts give 32.5, 55, 77.5 and 100.
			_progressUpdater.ProgressJob(10 + 90 * done / operations.Count)
		Next
	End Sub

	Private Sub StoreVersion(ByVal sql As String, ByVal version As Integer)
		Dim command = _databaseAccess.CreateSqlCommand(sql)
		command.Parameters.AddWithValue("@version", version)
		command.ExecuteNonQuery()
	End Sub

	''' <summary>
	''' Rows are mapped by LoadFields ordinals. CardGifts' column order must therefore match
	''' LoadFields and Gift's property names, or a value lands in the wrong property or SetValue
	''' fails.
	''' </summary>
	Private Shared Function ReadGifts(ByVal command As SqlCommand) As List(Of Gift)
		Dim gifts As New List(Of Gift)
		Using reader = command.ExecuteReader()
			While reader.Read()
				gifts.Add(PluginContext.ReadRow(Of Gift)(reader, GetType(LoadFields)))
			End While
		End Using
		Return gifts
	End Function
End Class
