' Stand-in for the host program's interop library (its session, bypass and initialisation types),
' which cannot be had here. Only the members that the plug-in calls.
Namespace Blackbaud.PIA.RE7.BBInterfaces
	Public Interface IBBSessionContext
		ReadOnly Property RegRoot As String
	End Interface

	Public Interface IBBBBPS
		Sub Init()
	End Interface

	Public Enum BYPASS_FLAG
		BF_ENCRYPT
	End Enum
End Namespace

Namespace mshtml
	' Stand-in for the browser's event object, which the plug-in only names.
	Public Interface IHTMLEventObj
	End Interface
End Namespace
