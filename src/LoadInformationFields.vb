''' <summary>
''' Names seven load-information settings, valued 0 to 6 in declaration order.
''' </summary>
Friend Enum LoadInformationFields
    CurrentVersion
    VersionToUpload
    LastUpdate
    TenantId
    PluginUserName
    PluginPassword
    DatabaseId
End Enum
