' Wraps a sequence of gifts as the bulk orders request body.
Imports System.Collections.Generic
Imports ReconciliationPluginUI.Initialization.WebContracts

Friend Class OrderBlock
    Public Property Orders As IEnumerable(Of Gift)
End Class
