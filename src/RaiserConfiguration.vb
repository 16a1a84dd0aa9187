''' <summary>
''' Holds one settable middle name prefix string.
''' </summary>
Friend Class RaiserConfiguration
    Public Property MiddleNamePrefix As String
End Class
