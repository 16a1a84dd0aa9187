''' <summary>
''' Carries the account fields that Register sends in its registration request body.
''' </summary>
Friend Class RegistrationInformation
    Public Property UserName As String
    Public Property DatabaseUniqueIdentifier As String
    Public Property SourceApplication As String
    Public Property TenantId As String
    Public Property Password As String
End Class
