' Client for the orders, database and plugin group endpoints, adding a tenant header to each
' non-GET JSON request. Single-item calls go through the base Request and throw on failure. Bulk
' gift uploads are sent asynchronously with at most six in flight, and their failures are queued
' as text. Callers queue uploads with PutAsync and end with FinishAsyncAndGetErrors to wait for
' them and collect the errors.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Threading
Imports RestSharp
Imports ReconciliationPluginUI.Initialization.WebContracts

Friend Class ReconciliationService
    Inherits ReconciliationServiceBase

    Private ReadOnly _concurrentRequestSemaphore As SemaphoreSlim
    ''' <summary>
    ''' Each async request takes one permit and AsyncCallback returns it, so a seventh request
    ''' blocks its caller until an earlier one completes.
    ''' </summary>
    Private Const MaxRequests As Integer = 6
    Private ReadOnly _asyncErrors As ConcurrentQueue(Of String)
    Private ReadOnly _tenantId As String

    Public Sub New(ByVal tenantId As String)
        _tenantId = tenantId
        _concurrentRequestSemaphore = New SemaphoreSlim(MaxRequests, MaxRequests)
        _asyncErrors = New ConcurrentQueue(Of String)
    End Sub

    Public Sub Put(ByVal id As String, ByVal gift As Gift)
        ' The {id} segment in the path is filled with id by CreateJsonRequest.
        MyBase.Put("orders/{id}", id, gift)
    End Sub

    Public Sub PutAsync(ByVal gift As IEnumerable(Of Gift))
        PutAsync("orders_bulk", New OrderBlock() With {.Orders = gift})
    End Sub

    Public Sub DeleteGift(ByVal id As String)
        Delete("orders/{id}", id)
    End Sub

    Protected Overrides Function GetJsonRequest(ByVal path As String, ByVal body As Object) As IRestRequest
        Dim jsonRequest As IRestRequest = MyBase.GetJsonRequest(path, body)
        ' GET requests are built by GetJsonGetRequest, which is not overridden, so they carry no
        ' X-Tenant header.
        jsonRequest.AddHeader("X-Tenant", _tenantId)
        Return jsonRequest
    End Function

    Private Function RequestAsync(ByVal requestMethod As Method, ByVal path As String, ByVal id As String, ByVal body As Object) As RestRequestAsyncHandle
        ' Blocks until a permit is free; the permit is returned by AsyncCallback, not here.
        _concurrentRequestSemaphore.Wait()
        Dim preparedRequest As IRestRequest = CreateJsonRequest(path, body, id, requestMethod)
        Return Service.ExecuteAsync(preparedRequest, AddressOf AsyncCallback)
    End Function

    Public Function HasAsyncErrors() As Boolean
        ' Only a snapshot count; the queue is left intact for FinishAsyncAndGetErrors.
        Return _asyncErrors.Count > 0
    End Function

    Public Function FinishAsyncAndGetErrors() As IEnumerable(Of String)
        Dim errors As New List(Of String)()

        ' Wait for all request to finish.
        For permit = 1 To MaxRequests
            ' Holding all six permits means no request is still in flight. With two outstanding,
            ' four Waits return at once and the last two wait for those callbacks.
            _concurrentRequestSemaphore.Wait()
        Next

        Dim e As String = Nothing
        While (_asyncErrors.TryDequeue(e))
            errors.Add(e)
        End While

        ' Release all threads.
        _concurrentRequestSemaphore.Release(MaxRequests)

        ' Permits are back at six, so another batch can follow; errors returned here have been
        ' removed from the queue.
        Return errors
    End Function

    Private Sub AsyncCallback(ByVal response As IRestResponse, ByVal asyncHandle As RestRequestAsyncHandle)
        ' The permit is released last, after the errors are queued, and whatever the response
        ' holds. A single response can queue two messages: one for the transport error and one
        ' for the non-OK status.
        Try
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                _asyncErrors.Enqueue(String.Format("Cannot communicate with remote service {0}" & vbLf, response.ErrorException.Message))
            End If
            If response.StatusCode <> HttpStatusCode.OK Then
                _asyncErrors.Enqueue(String.Format("Invalid response on Http request. Remote error : {0}" & vbLf, response.Content))
            End If
        Finally
            _concurrentRequestSemaphore.Release()
        End Try
    End Sub


    Private Function Delete(ByVal path As String, ByVal id As String) As IRestResponse
        Return Request(Method.DELETE, path, id, Nothing)
    End Function

    Private Function PutAsync(ByVal path As String, ByVal body As Object) As RestRequestAsyncHandle
        Return RequestAsync(Method.PUT, path, Nothing, body)
    End Function

    Public Sub PutDatabase(ByVal databaseInformation As WebContracts.DatabaseInformation)
        ' The database resource is always addressed with id 1, not a caller-supplied id.
        MyBase.Put("databases/{id}", "1", databaseInformation)
    End Sub

    Public Sub PutUserGroup(ByVal id As String, ByVal name As String)
        MyBase.Put("plugingroups/{id}", id, New PluginGroupInformation() With {.Name = name})
    End Sub

    Public Sub PutBbmsAccount(ByVal gatewayInformation As BlackbaudGatewayInformation)
        MyBase.Put("databases/{id}/blackbaudgateway", "1", gatewayInformation)
    End Sub

    Public Function GetAuthorizationToken() As String
        Return Authorization
    End Function

    Public Function GetUserGroups() As IEnumerable(Of PluginGroupAccessInformation)
        Dim response As IRestResponse = HttpGet("plugingroups", Nothing)
        ' HttpGet has already thrown on any non-OK status, so only a 200 body reaches the
        ' deserializer.
        Return DirectCast(SimpleJson.DeserializeObject(response.Content, GetType(IEnumerable(Of PluginGroupAccessInformation))), IEnumerable(Of PluginGroupAccessInformation))
    End Function
End Class
