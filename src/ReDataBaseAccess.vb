Imports System.Data.SqlClient

''' <summary>
''' An open connection to the host database that the registry values under regRoot name.
''' </summary>
Friend Class ReDataBaseAccess
	Private ReadOnly _connection As SqlConnection

	''' <summary>
	''' Copies every value under the key into the connection-string builder by its name, so each
	''' value name must be a connection-string keyword such as Data Source. The connection is opened
	''' here, and every command made later runs on it.
	''' </summary>
	Public Sub New(ByVal regRoot As String)
		Dim builder As New SqlConnectionStringBuilder
		Using key = Registry.CurrentUser.OpenSubKey(regRoot)
			For Each name In key.GetValueNames()
				builder(name) = key.GetValue(name)
			Next
		End Using
		_connection = New SqlConnection(builder.ConnectionString)
		_connection.Open()
	End Sub

	''' <summary>
	''' All commands share the one open connection. A reader that is still open blocks other
	''' commands on that connection unless multiple active result sets are switched on.
	''' </summary>
	Public Function CreateSqlCommand(ByVal sql As String) As SqlCommand
		Return New SqlCommand(sql, _connection)
	End Function

	Public Sub ExecuteNonQuery(ByVal sql As String, ByVal timeoutSeconds As Integer)
		Using command = CreateSqlCommand(sql)
			' CommandTimeout is in seconds. Zero means wait without limit.
			command.CommandTimeout = timeoutSeconds
			command.ExecuteNonQuery()
		End Using
	End Sub

	Public Function ExecuteScalar(ByVal sql As String) As Object
		Using command = CreateSqlCommand(sql)
			Return command.ExecuteScalar()
		End Using
	End Function
End Class
