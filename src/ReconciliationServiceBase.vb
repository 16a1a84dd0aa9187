' Base REST client. Login fetches a bearer token and attaches it to the shared client. Every
' request is built by CreateJsonRequest and sent by Request, which throws on transport errors and
' non-OK statuses. Calls that need authorization have to follow Login, since requests carry the
' token only after it has been set.
Imports System.Net
Imports RestSharp

Friend Class ReconciliationServiceBase
    Protected ReadOnly ServiceUrl As String
    Protected ReadOnly Service As RestClient
    Protected Authorization As String

    Public Sub New()
        ServiceUrl = ServiceUrlProvider.GetApiUrl()
        Service = New RestClient(ServiceUrl + "/api/v1")
        ' RestSharp timeouts are in milliseconds, so each call waits at most 30 seconds.
        Service.Timeout = 30000
    End Sub

    Public Sub Login(ByVal loginMode As String, ByVal pluginUser As String, ByVal password As String)
        ' The token endpoint sits at the service root, outside the /api/v1 base used by Service.
        Dim tokenService As New RestClient(ServiceUrl + "/Token")
        Dim tokenRequest = New RestRequest()
        tokenRequest.AddParameter("grant_type", "password")
        tokenRequest.AddParameter("username", pluginUser)
        tokenRequest.AddParameter("password", password)
        Dim response = tokenService.Post(tokenRequest)
        If (response.StatusCode <> HttpStatusCode.OK) Then
            Throw New InvalidOperationException("Cannot get access token for " + loginMode)
        End If
        Dim jobj = DirectCast(SimpleJson.DeserializeObject(response.Content), JsonObject)
        Dim value As Object = Nothing
        jobj.TryGetValue("access_token", value)
        ' If the response has no access_token, value stays Nothing, and so do Authorization and
        ' the bearer token.
        Authorization = CType(value, String)
        Service.Authenticator = New OAuth2AuthorizationRequestHeaderAuthenticator(Authorization, "bearer")
    End Sub

    Protected Overridable Function GetJsonRequest(ByVal path As String, ByVal body As Object) As IRestRequest
        Dim jsonRequest = New RestRequest()
        jsonRequest.Resource = path
        jsonRequest.RequestFormat = DataFormat.Json

        If Not body Is Nothing Then
            jsonRequest.AddBody(body)
        End If

        Return jsonRequest
    End Function

    Protected Overridable Function GetJsonGetRequest(ByVal path As String, ByVal body As Object) As IRestRequest
        Dim jsonRequest = New RestRequest()
        jsonRequest.Resource = path
        jsonRequest.RequestFormat = DataFormat.Json
        If Not body Is Nothing Then
            ' Flattens the body's public properties into parameters, which RestSharp sends as the
            ' query string on a GET. An anonymous object with applicationName and serialNumber
            ' becomes two query values.
            Dim properties = body.GetType().GetProperties()
            For Each prop In properties
                jsonRequest.AddParameter(prop.Name, prop.GetValue(body, Nothing))
            Next
        End If
        Return jsonRequest
    End Function

    Protected Function Request(ByVal requestMethod As Method, ByVal path As String, ByVal id As String, ByVal body As Object) As IRestResponse
        Dim preparedRequest = CreateJsonRequest(path, body, id, requestMethod)
        Dim response = Service.Execute(preparedRequest)
        ' Transport errors are checked before the status, and only 200 passes: a 201 or 204 still
        ' throws, with the response body in the message.
        If Not String.IsNullOrEmpty(response.ErrorMessage) Then
            Throw New InvalidOperationException("Cannot communicate with remote service", response.ErrorException)
        End If
        If response.StatusCode <> HttpStatusCode.OK Then
            Throw New InvalidOperationException("Invalid response on Http request. Remote error : " + response.Content)
        End If
        Return response
    End Function

    Protected Function CreateJsonRequest(ByVal path As String, ByVal body As Object, ByVal id As String, ByVal requestMethod As Method) As IRestRequest
        Dim jsonRequest As IRestRequest
        If requestMethod = Method.GET Then
            jsonRequest = GetJsonGetRequest(path, body)
        Else
            jsonRequest = GetJsonRequest(path, body)
        End If

        ' Only a non-empty id is bound to the {id} segment.
        If Not String.IsNullOrEmpty(id) Then
            jsonRequest.AddUrlSegment("id", id)
        End If
        ' Force overloaded verbs.
        jsonRequest.Method = requestMethod
        Return jsonRequest
    End Function

    Protected Function Put(ByVal path As String, ByVal id As String, ByVal body As Object) As IRestResponse
        Return Request(Method.PUT, path, id, body)
    End Function

    Protected Function HttpGet(ByVal path As String, ByVal body As Object) As IRestResponse
        Return Request(Method.GET, path, Nothing, body)
    End Function

    Protected Function Post(ByVal path As String, ByVal id As String, ByVal body As Object) As IRestResponse
        Return Request(Method.POST, path, id, body)
    End Function
End Class
