' Makes calls as the shared plugin account, and each public method logs in again before its
' request. The calls either register a new account or ask whether enrollment is allowed.
Imports RestSharp
Imports RestSharp.Deserializers

Public Class CanEnrollResponse
    Public Property CanEnroll As String
End Class

Friend Class ReconciliationServicePlugin
    Inherits ReconciliationServiceBase


    Public Sub Login_AsPluginUser()
        MyBase.Login("plugin", "plugin_user", "PLUGIN_USER_PASSWORD")
    End Sub

    Public Sub Register(ByVal userName As String, ByVal password As String, ByVal tenantId As String, ByVal databaseIdentifier As String)
        Login_AsPluginUser()
        Dim account = New RegistrationInformation() With _
            {
                .DatabaseUniqueIdentifier = databaseIdentifier,
                .Password = password,
                .SourceApplication = "RE 7",
                .TenantId = tenantId,
                .UserName = userName
            }

        ' No id is passed, so there is no segment to fill.
        Put("account/registration", Nothing, account)
    End Sub

    Public Function CanEnroll(ByVal applicationName As String, ByVal serialNumber As String) As Boolean
        Login_AsPluginUser()
        Dim response = HttpGet("enrollment/canEnroll", New With {
                .applicationName = applicationName,
                .serialNumber = serialNumber
             })
        Dim json = New JsonDeserializer()
        Dim result = json.Deserialize(Of CanEnrollResponse)(response)
        ' The answer is text: true in any casing yields True, and any other value, including
        ' Nothing, yields False.
        Return String.Compare(result.CanEnroll, "true", StringComparison.InvariantCultureIgnoreCase) = 0
    End Function
End Class
