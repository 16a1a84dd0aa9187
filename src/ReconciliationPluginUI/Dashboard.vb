Imports ReconciliationPluginBase
Imports ReconciliationPluginUI.Initialization

Namespace Global.ReconciliationPluginUI
	''' <summary>
	''' The plug-in's page in the host. Once its handle exists it starts the initialisation, whose
	''' worker thread calls the members below; each of them runs on the UI thread.
	''' </summary>
	Public Class Dashboard
		Inherits UserControl

		Private ReadOnly _sc As Blackbaud.PIA.RE7.BBInterfaces.IBBSessionContext
		Private ReadOnly _browser As New WebBrowser With {.Dock = DockStyle.Fill}
		Private ReadOnly _status As New Label With {.Dock = DockStyle.Top}
		Private ReadOnly _progress As New ProgressBar With {.Dock = DockStyle.Top}

		Public Sub New(ByVal sc As Blackbaud.PIA.RE7.BBInterfaces.IBBSessionContext)
			_sc = sc
			Dock = DockStyle.Fill
			Controls.AddRange({_browser, _progress, _status})
		End Sub

		''' <summary>
		''' Invoke from the worker thread needs a window handle, so starting here avoids calling it
		''' too early. This runs again whenever the handle is recreated, and each time it starts
		''' another initialisation.
		''' </summary>
		Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
			MyBase.OnHandleCreated(e)
			Dim initializer = New PluginInitializer(Me, _sc, New DatabaseRestoreVerifier(_sc.RegRoot))
			initializer.Initialize()
		End Sub

		''' <summary>
		''' CInt rounds half to even: 42.5 shows 42 and 43.5 shows 44. A value outside 0 to 100
		''' makes ProgressBar.Value throw on the UI thread, and Invoke passes that exception back to
		''' the worker.
		''' </summary>
		Public Sub Busy(ByVal description As String, ByVal percentage As Double)
			ShowStatus(description, CInt(percentage))
		End Sub

		Public Sub Completed()
			ShowStatus("Completed", 100)
		End Sub

		Public Sub DatabaseDisconnected()
			ShowStatus("Database disconnected", 0)
		End Sub

		Public Sub [Error](ByVal message As String)
			ShowStatus(message, 0)
		End Sub

		''' <summary>
		''' False when the control is gone, so the initialisation stops.
		''' </summary>
		Public Function GoToReconciliationSite() As Boolean
			Return OnUiThread(Sub() _browser.Navigate(ServiceUrlProvider.GetApiUrl()))
		End Function

		Public Sub GoToMarketing()
			OnUiThread(Sub() _browser.Navigate(ServiceUrlProvider.GetApiUrl() + "/marketing"))
		End Sub

		Public Sub SetAuthorizeForPage(ByVal token As String)
			' This Navigate overload sends the extra header text with the request, so each header
			' line must end in CR LF. The target frame is empty and no post data is sent.
			OnUiThread(Sub() _browser.Navigate(New Uri(ServiceUrlProvider.GetApiUrl()), "", Nothing, "Authorization: Bearer " + token + vbCrLf))
		End Sub

		Private Sub ShowStatus(ByVal text As String, ByVal percentage As Integer)
			OnUiThread(Sub()
						   _status.Text = text
						   _progress.Value = percentage
					   End Sub)
		End Sub

		''' <summary>
		''' Returns False only when the control was disposed before the call. Invoke blocks the
		''' calling thread until the action has run on the UI thread.
		''' </summary>
		Private Function OnUiThread(ByVal action As Action) As Boolean
			If IsDisposed Then
				Return False
			End If
			If InvokeRequired Then Invoke(action) Else action()
			Return True
		End Function
	End Class
End Namespace
