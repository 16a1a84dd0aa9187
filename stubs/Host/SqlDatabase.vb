' Part of the SQL Server stand-in: one database, kept in a SQLite file, that runs the T-SQL the
' plug-in and the host send. Statements are split, their SQL Server forms turned into SQLite's,
' variables bound as parameters, and a table's trigger run after each statement that changes it,
' with inserted and deleted filled by SQLite triggers.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class StatementResult
	Public Columns As String()
	Public Rows As New List(Of Object())
	Public Count As Integer
End Class

Public Class SqlDatabase
	Private Const CurrentTime As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
	Private Const HostTables As String =
		"CREATE TABLE GENERAL_INFORMATION (SERIAL_NUMBER nvarchar(50), BB_MERCH_SERVICE_USERNAME nvarchar(100), BB_MERCH_SERVICE_PWD nvarchar(100));" +
		"CREATE TABLE RECORDS (ID int, CONSTITUENT_ID nvarchar(20), FIRST_NAME nvarchar(50), LAST_NAME nvarchar(100), MIDDLE_NAME nvarchar(50), ORG_NAME nvarchar(100), KEY_INDICATOR nchar(1));" +
		"CREATE TABLE GIFT (ID int, CONSTIT_ID int, [TYPE] int, PAYMENT_TYPE int, AMOUNT money, DTE datetime, DATE_ADDED datetime, DATE_LAST_CHANGED datetime, BATCH_NUMBER nvarchar(50), USER_GIFT_ID nvarchar(50), AUTHORIZATION_CODE nvarchar(50), CARDHOLDER_NAME nvarchar(100), CREDIT_CARD_NUMBER nvarchar(50), CREDIT_TYPE nvarchar(50), BBMS_ID nvarchar(50));" +
		"CREATE TABLE USER_GROUPS (ID int, NAME nvarchar(100));" +
		"CREATE TABLE _triggers (tbl nvarchar(128) PRIMARY KEY, body nvarchar);" +
		"CREATE VIEW sysobjects AS SELECT name, 'U' xtype, 0 parent_obj FROM sqlite_master WHERE type = 'table';" +
		"CREATE TABLE _meta (create_date datetime); INSERT INTO _meta VALUES (" + CurrentTime + ");"
	''' <summary>
	''' NEWID() gives 32 lowercase hex digits without dashes, where SQL Server returns a
	''' uniqueidentifier. With identity dropped, an insert that leaves the column out stores null,
	''' where SQL Server would assign the next number.
	''' </summary>
	Private Shared ReadOnly Translations As String(,) = {
		{"\bdbo\.", ""}, {"\bN'", "'"}, {"\(max\)", ""}, {"\bclustered\s+", ""},
		{"\bidentity\s+primary\s+key\b", ""}, ' Keys are not kept: SQLite could not drop the column later.
		{"\bGETDATE\(\)", CurrentTime}, {"\bNEWID\(\)", "lower(hex(randomblob(16)))"},
		{"\bOBJECT_ID\s*\(\s*'([^']*)'[^)]*\)", "(SELECT rowid FROM sqlite_master WHERE lower(name) = lower('$1'))"}}
	Private ReadOnly _file As String
	Private ReadOnly _name As String
	Private _connection As SqliteConnection

	Public Sub New(ByVal file As String, ByVal name As String)
		_file = file
		_name = name
		Dim isNew = Not IO.File.Exists(file)
		Open()
		If isNew Then
			Query(HostTables, Nothing)
		End If
	End Sub

	Private Sub Open()
		_connection = New SqliteConnection("Data Source=" + _file)
		_connection.Open()
	End Sub

	Public Function Execute(ByVal batch As String, ByVal variables As Dictionary(Of String, Object)) As List(Of StatementResult)
		Dim results As New List(Of StatementResult)
		' All connections to one database run one batch at a time here, where SQL Server runs them
		' concurrently.
		SyncLock Me
			Run(batch, New Dictionary(Of String, Object)(variables, StringComparer.OrdinalIgnoreCase), results)
		End SyncLock
		Return results
	End Function

	Private Sub Run(ByVal batch As String, ByVal variables As Dictionary(Of String, Object), ByVal results As List(Of StatementResult))
		Dim rest = batch.Trim()
		While rest <> ""
			Dim m = Regex.Match(rest, "^(create|alter)\s+trigger\s+\S+\s+on\s+(?:dbo\.)?(\w+)\s+for\s+[\w\s,]+?\s+as\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
			If m.Success Then
				SaveTrigger(m.Groups(2).Value, m.Groups(3).Value)
				Return
			End If
			m = Regex.Match(rest, "^(declare\s+(@\w+)\s+(as\s+)?\w+(\(\w+\))?\s*;?|begin\b|end\b)", RegexOptions.IgnoreCase)
			If m.Success Then
				If m.Groups(2).Success Then variables(m.Groups(2).Value) = DBNull.Value
			Else
				m = Regex.Match(rest, "^('[^']*'|[^;'])*;?")
				RunStatement(m.Value.TrimEnd(";"c).Trim(), variables, results)
			End If
			rest = rest.Substring(m.Length).Trim()
		End While
	End Sub

	Private Sub RunStatement(ByVal statement As String, ByVal variables As Dictionary(Of String, Object), ByVal results As List(Of StatementResult))
		Dim m = Regex.Match(statement, "^(?:(set\s+nocount\b|alter\s+table\s+\S+\s+(?:alter\s+column|drop\s+constraint)).*|if\s+(.+?)\s+((?:select|insert|update|delete|exec|set)\b.*?)(?:\s+else\s+(.*))?|exec\s*\(\s*(@\w+)\s*\)|(?:set|select)\s+(@\w+)\s*=\s*(.*)|backup\s+database\s+\S+\s+to\s+disk\s*=\s*N?'(.*)'|restore\s+database\s+\S+\s+from\s+disk\s*=\s*N?'(.*)')$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
		Dim g = m.Groups
		' SET NOCOUNT is skipped, so every statement still reports its row count, unlike SQL
		' Server with NOCOUNT ON.
		If g(1).Success Then
			' What SQLite cannot do and no read depends on.
		ElseIf g(2).Success Then
			Dim holds = Convert.ToInt64(Query("SELECT CASE WHEN " + g(2).Value + " THEN 1 ELSE 0 END", variables).Rows(0)(0)) = 1
			Run(If(holds, g(3).Value, g(4).Value), variables, results)
		ElseIf g(5).Success Then
			If Not IsDBNull(variables(g(5).Value)) Then Run(CStr(variables(g(5).Value)), variables, results)
		ElseIf g(6).Success Then
			Dim rows = Query("SELECT " + g(7).Value, variables).Rows
			If rows.Count > 0 Then variables(g(6).Value) = rows(rows.Count - 1)(0)
		ElseIf g(8).Success Then
			' The file is replaced, where SQL Server's BACKUP without INIT appends a new backup
			' set to an existing file.
			IO.File.Delete(g(8).Value)
			Query("VACUUM INTO '" + g(8).Value.Replace("'", "''") + "'", Nothing)
		ElseIf g(9).Success Then
			' A restored database gets a new create_date, as on SQL Server.
			_connection.Close()
			IO.File.Copy(g(9).Value, _file, True)
			Open()
			Query("UPDATE _meta SET create_date = " + CurrentTime, Nothing)
		Else
			Dim changed = Regex.Match(statement, "^(?:insert\s+into|update|delete\s+from|delete)\s+(?:dbo\.)?\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
			Dim trigger = Query("SELECT body FROM _triggers WHERE tbl = lower(@table)", New Dictionary(Of String, Object) From {{"@table", changed}}).Rows
			If trigger.Count > 0 Then Query("DELETE FROM inserted; DELETE FROM deleted", Nothing)
			results.Add(Query(statement, variables))
			If trigger.Count > 0 Then Run(CStr(trigger(0)(0)), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), New List(Of StatementResult))
		End If
	End Sub

	' The trigger's text is kept to run after each change; SQLite triggers on the table fill
	' inserted (new rows) and deleted (old rows) for it.
	Private Sub SaveTrigger(ByVal table As String, ByVal body As String)
		Query("INSERT OR REPLACE INTO _triggers VALUES (lower(@table), @body)", New Dictionary(Of String, Object) From {{"@table", table}, {"@body", body}})
		Dim columns As New List(Of String)
		For Each column In Query("PRAGMA table_info(" + table + ")", Nothing).Rows
			columns.Add(CStr(column(1)))
		Next
		For Each capture In {"INSERT NEW inserted", "UPDATE NEW inserted", "UPDATE OLD deleted", "DELETE OLD deleted"}
			Dim parts = capture.Split(" "c)
			Query("CREATE TABLE IF NOT EXISTS " + parts(2) + " AS SELECT * FROM " + table + " WHERE 0;" +
				  "CREATE TRIGGER IF NOT EXISTS " + table + "_" + parts(0) + "_" + parts(2) + " AFTER " + parts(0) + " ON " + table +
				  " BEGIN INSERT INTO " + parts(2) + " VALUES (" + parts(1) + "." + String.Join(", " + parts(1) + ".", columns) + "); END", Nothing)
		Next
	End Sub

	Private Function Query(ByVal sql As String, ByVal variables As Dictionary(Of String, Object)) As StatementResult
		For i = 0 To Translations.GetLength(0) - 1
			sql = Regex.Replace(sql, Translations(i, 0), Translations(i, 1), RegexOptions.IgnoreCase)
		Next
		sql = Regex.Replace(sql, "\bDB_NAME\(\)", "'" + _name + "'", RegexOptions.IgnoreCase)
		sql = Regex.Replace(sql, "\bsys\.databases\b", "(SELECT '" + _name + "' AS name, create_date FROM _meta)", RegexOptions.IgnoreCase)
		Using command = New SqliteCommand(sql, _connection)
			For Each name As Match In Regex.Matches(sql, "'[^']*'|@\w+")
				If name.Value.StartsWith("@") AndAlso Not command.Parameters.Contains(name.Value) Then
					command.Parameters.AddWithValue(name.Value, variables(name.Value))
				End If
			Next
			Using reader = command.ExecuteReader()
				Dim result As New StatementResult With {.Columns = New String(reader.FieldCount - 1) {}}
				For i = 0 To reader.FieldCount - 1
					result.Columns(i) = reader.GetName(i)
				Next
				While reader.Read()
					Dim row(reader.FieldCount - 1) As Object
					reader.GetValues(row)
					result.Rows.Add(row)
				End While
				result.Count = Math.Max(reader.RecordsAffected, result.Rows.Count)
				Return result
			End Using
		End Using
	End Function
End Class
