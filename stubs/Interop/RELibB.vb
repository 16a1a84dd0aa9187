' Stand-in for the host program's common-code and general-information classes, which cannot be had
' here. Load reads dbo.GENERAL_INFORMATION of the database that the context's RegRoot names.
Imports Blackbaud.PIA.RE7.BBInterfaces

Namespace Blackbaud.PIA.RE7.RELibB
	' In the column order of the SELECT in CGenInfoClass.Load.
	Public Enum EGENINFOFields
		EGENINFO_SERIAL_NUMBER
		EGENINFO_BB_MERCH_SERVICE_USERNAME
		EGENINFO_BB_MERCH_SERVICE_PWD
	End Enum

	Public Class CCommonCodeClass
		Private _context As IBBSessionContext

		Public Sub Init(ByVal context As IBBSessionContext)
			_context = context
		End Sub

		' The host's bypass context reaches the same database as the session.
		Public Function GetBypassContext(ByVal flag As BYPASS_FLAG, ByVal key As String) As IBBSessionContext
			Return _context
		End Function
	End Class

	Public Class CGenInfoClass
		Implements IBBBBPS
		Private _context As IBBSessionContext
		Private ReadOnly _values(2) As String

		Public Sub Init(ByVal context As IBBSessionContext)
			_context = context
		End Sub

		Private Sub InitBBPS() Implements IBBBBPS.Init
			' Nothing to prepare: Load reads the database itself.
		End Sub

		Public Sub Load()
			Dim builder As New SqlConnectionStringBuilder
			Using key = Registry.CurrentUser.OpenSubKey(_context.RegRoot)
				For Each name In key.GetValueNames()
					builder(name) = key.GetValue(name)
				Next
			End Using
			Using connection As New SqlConnection(builder.ConnectionString)
				connection.Open()
				Using reader = New SqlCommand("SELECT SERIAL_NUMBER, BB_MERCH_SERVICE_USERNAME, BB_MERCH_SERVICE_PWD FROM dbo.GENERAL_INFORMATION", connection).ExecuteReader()
					If reader.Read() Then
						For i = 0 To _values.Length - 1
							_values(i) = Convert.ToString(reader(i))
						Next
					End If
				End Using
			End Using
		End Sub

		Public ReadOnly Property Fields(ByVal field As EGENINFOFields) As String
			Get
				Return _values(field)
			End Get
		End Property
	End Class
End Namespace
