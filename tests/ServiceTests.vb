Imports ReconciliationPluginUI.Initialization
Imports ReconciliationPluginUI.Initialization.WebContracts

Public Class ServiceTests
	Private Shared Function Register(ByVal tenant As String) As ReconciliationService
		' The tenant serves as both account name and tenant, with password "secret". A new client
		' then logs in with those credentials.
		Call New ReconciliationServicePlugin().Register(tenant, "secret", tenant, "database")
		Dim service = New ReconciliationService(tenant)
		service.Login("test", tenant, "secret")
		Return service
	End Function

	Public Sub New()
		' Reading Service forces the one-time startup before any test calls the web service.
		Assert.NotNull(Service)
	End Sub

	<Fact>
	Public Sub ARegisteredAccountLogsInAndAWrongPasswordDoesNot()
		Dim tenant = Guid.NewGuid().ToString("N")
		Assert.NotNull(Register(tenant).GetAuthorizationToken())
		' A new client with the wrong password throws, and the message names the user "test".
		Dim failure = Assert.Throws(Of InvalidOperationException)(Sub() Call New ReconciliationService(tenant).Login("test", tenant, "wrong"))
		Assert.Equal("Cannot get access token for test", failure.Message)
	End Sub

	<Fact>
	Public Sub CanEnrollIsTrueForTheListedSerialNumbersOnly()
		' The outcome follows the EnrollingSerialNumbers setting that StandIns passes to
		' ServiceStandIn.
		Assert.True(New ReconciliationServicePlugin().CanEnroll("RE 7", "RE7-1001"))
		Assert.False(New ReconciliationServicePlugin().CanEnroll("RE 7", "RE7-2002"))
	End Sub

	<Fact>
	Public Sub UploadsAreStoredForTheTenantAndRefusalsComeBack()
		Dim tenant = Guid.NewGuid().ToString("N")
		Dim service = Register(tenant)
		' PutAsync only queues the uploads; their failures surface as a list when
		' FinishAsyncAndGetErrors is called.
		service.PutAsync(Enumerable.Range(1, 3).Select(Function(id) New Gift With {.Id = id}).ToList())
		Assert.Empty(service.FinishAsyncAndGetErrors())
		service.DeleteGift("2")
		Assert.Equal({"1", "3"}, StandIns.Service.Stored(tenant, "orders").Keys)

		' This client never logs in: its upload failure comes back in the error list, while
		' DeleteGift throws instead.
		Dim refused = New ReconciliationService(tenant)
		refused.PutAsync({New Gift})
		Assert.NotEmpty(refused.FinishAsyncAndGetErrors())
		Assert.Throws(Of InvalidOperationException)(Sub() refused.DeleteGift("1"))
	End Sub
End Class
