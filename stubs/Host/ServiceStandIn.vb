' Stand-in for the reconciliation web service, which cannot be had here: the routes the plug-in
' calls, with accounts, tokens and each tenant's data kept in memory, and a line printed per request.
' A call needs a bearer token, and one that changes a tenant's data (all but GET and the
' registration, whose body names its tenant) needs X-Tenant.
Imports System.Net
Imports RestSharp

Public Class ServiceStandIn
	Private ReadOnly _listener As New HttpListener
	Private ReadOnly _accounts As New Dictionary(Of String, String()) ' user name: password, tenant
	Private ReadOnly _tokens As New Dictionary(Of String, String)
	Private ReadOnly _stored As New Dictionary(Of String, Dictionary(Of String, Object))
	Private ReadOnly _enrollingSerialNumbers As String()

	Public Sub New(ByVal url As String, ByVal pluginUser As String, ByVal pluginPassword As String, ByVal enrollingSerialNumbers As String())
		_listener.Prefixes.Add(url.TrimEnd("/"c) + "/")
		_accounts(pluginUser) = {pluginPassword, Nothing}
		_enrollingSerialNumbers = enrollingSerialNumbers
	End Sub

	Public Sub Start()
		_listener.Start()
		Background(Sub()
					   While True
						   Dim context = _listener.GetContext()
						   Background(Sub() Answer(context))
					   End While
				   End Sub)
	End Sub

	''' <summary>
	''' What a tenant holds of one kind (orders, plugingroups, databases), by id.
	''' </summary>
	Public Function Stored(ByVal tenant As String, ByVal kind As String) As Dictionary(Of String, Object)
		SyncLock _stored
			If Not _stored.ContainsKey(tenant + kind) Then _stored(tenant + kind) = New Dictionary(Of String, Object)
			Return _stored(tenant + kind)
		End SyncLock
	End Function

	Private Sub Answer(ByVal context As HttpListenerContext)
		Dim request = context.Request
		Dim body = New StreamReader(request.InputStream).ReadToEnd()
		Dim route = request.Url.AbsolutePath.Split("/"c).Skip(3).Concat({""}).ToArray()
		Dim tenant = request.Headers("X-Tenant")
		Dim user As String = Nothing
		Dim content = ""
		Dim change = ""
		context.Response.StatusCode = 200
		SyncLock _accounts
			If request.Url.AbsolutePath = "/Token" Then
				Dim form = body.Split("&"c).Select(Function(pair) pair.Split("="c)).ToDictionary(Function(pair) pair(0), Function(pair) Uri.UnescapeDataString(pair(1).Replace("+", " ")))
				If form("grant_type") = "password" AndAlso _accounts.ContainsKey(form("username")) AndAlso _accounts(form("username"))(0) = form("password") Then
					Dim token = Guid.NewGuid().ToString("N")
					_tokens(token) = form("username")
					content = "{""access_token"":""" + token + """,""token_type"":""bearer""}"
					change = "token for " + form("username")
				Else
					context.Response.StatusCode = 400
				End If
			ElseIf Not _tokens.TryGetValue(If(request.Headers("Authorization"), "").Split(" "c).Last(), user) OrElse (request.HttpMethod <> "GET" AndAlso route(0) <> "account" AndAlso tenant Is Nothing) Then
				context.Response.StatusCode = 401
			Else
				tenant = If(tenant, _accounts(user)(1))
				Dim json = TryCast(SimpleJson.DeserializeObject(If(body = "", "{}", body)), JsonObject)
				Select Case request.HttpMethod + " " + route(0)
					Case "PUT account"
						_accounts(json("UserName").ToString()) = {json("Password").ToString(), json("TenantId").ToString()}
						change = "registered " & json("UserName").ToString()
					Case "GET enrollment"
						content = "{""CanEnroll"":""" + _enrollingSerialNumbers.Contains(request.QueryString("serialNumber")).ToString().ToLower() + """}"
					Case "PUT databases"
						Stored(tenant, "databases")(route(1) + route(2)) = json
					Case "GET plugingroups"
						content = SimpleJson.SerializeObject(Stored(tenant, "plugingroups").Select(Function(group) New Dictionary(Of String, Object) From {{"Id", group.Key}, {"Name", group.Value}}))
					Case "PUT plugingroups"
						Stored(tenant, "plugingroups")(route(1)) = json("Name")
					Case "PUT orders"
						Stored(tenant, "orders")(route(1)) = json
					Case "DELETE orders"
						Stored(tenant, "orders").Remove(route(1))
					Case "PUT orders_bulk"
						For Each order As JsonObject In CType(json("Orders"), JsonArray)
							Stored(tenant, "orders")(order("Id").ToString()) = order
						Next
					Case Else
						context.Response.StatusCode = 404
				End Select
				If change = "" AndAlso request.HttpMethod <> "GET" Then change = "tenant " & tenant & " holds " & Stored(tenant, "orders").Count & " orders"
			End If
		End SyncLock
		Console.WriteLine("{0} {1} {2} {3}", request.HttpMethod, request.Url.PathAndQuery, context.Response.StatusCode, change)
		Dim data = Encoding.UTF8.GetBytes(content)
		context.Response.OutputStream.Write(data, 0, data.Length)
		context.Response.Close()
	End Sub
End Class
