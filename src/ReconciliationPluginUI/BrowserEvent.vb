' Declares a delegate type for handlers that receive an MSHTML event object.
Imports ReconciliationPluginUI.Initialization
Imports mshtml

Namespace Global.ReconciliationPluginUI
	Public Delegate Sub BrowserEvent(ByVal e As IHTMLEventObj)
End Namespace
