' Stand-in for SQL Server, which cannot be had here: a TDS listener that logs any client in (no
' encryption) and runs its batches and sp_executesql calls on SqlDatabase, one SQLite file for each
' database name in its folder.
Imports System.Net
Imports System.Net.Sockets

Public Class SqlServerStandIn
	Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
	Private ReadOnly _listener As TcpListener
	Private ReadOnly _folder As String
	Private ReadOnly _databases As New Dictionary(Of String, SqlDatabase)(StringComparer.OrdinalIgnoreCase)

	Public Sub New(ByVal address As String, ByVal port As Integer, ByVal folder As String)
		_listener = New TcpListener(IPAddress.Parse(address), port)
		_folder = Directory.CreateDirectory(folder).FullName
	End Sub

	Public ReadOnly Property Port As Integer
		Get
			Return CType(_listener.LocalEndpoint, IPEndPoint).Port
		End Get
	End Property

	Public Sub Start()
		_listener.Start()
		Background(Sub()
					   While True
						   Dim client = _listener.AcceptTcpClient()
						   Background(Sub() Serve(client.GetStream()))
					   End While
				   End Sub)
	End Sub

	Private Sub Serve(ByVal stream As Stream)
		Dim database As SqlDatabase = Nothing
		Dim type As Byte
		Try
			Dim message = ReadMessage(stream, type)
			While message IsNot Nothing
				Dim response As New BinaryWriter(New MemoryStream)
				Try
					' Only prelogin, login, batch and RPC messages are answered. Any other
					' message, such as an attention or a transaction-manager request, gets an
					' empty reply, unlike SQL Server.
					Select Case type
						Case &H12 ' PRELOGIN: version, and no encryption
							response.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
						Case &H10 ' LOGIN7: the database name's offset and length stand at 68
							Dim name = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
							SyncLock _databases
								' A database name not seen before gets a new file holding the host
								' tables, where SQL Server refuses a login to a database that does
								' not exist.
								If Not _databases.TryGetValue(name, database) Then
									database = New SqlDatabase(Path.Combine(_folder, name + ".db"), name)
									_databases(name) = database
								End If
							End SyncLock
							' The collation, then LOGINACK for TDS 7.4.
							response.Write(New Byte() {&HE3, 8, 0, 7, 5}.Concat(Collation).Concat({0, &HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 16, 0, 0, 0}).ToArray())
							WriteDone(response, &HFD, 0, 0)
						Case 1 ' SQL batch, after its headers
							Dim start = BitConverter.ToInt32(message, 0)
							Respond(response, database.Execute(Encoding.Unicode.GetString(message, start, message.Length - start), New Dictionary(Of String, Object)), &HFD)
						Case 3 ' RPC: sp_executesql with its statement, its declarations, then the values
							Dim reader As New BinaryReader(New MemoryStream(message))
							reader.ReadBytes(reader.ReadInt32() - 4)
							' The procedure's name or number is skipped and never checked, so
							' every RPC runs as sp_executesql.
							Dim procedure = reader.ReadUInt16()
							reader.ReadBytes(If(procedure = &HFFFF, 2, procedure * 2) + 2)
							Dim values As New Dictionary(Of String, Object)
							While reader.BaseStream.Position < message.Length
								Dim name = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
								reader.ReadByte()
								values(If(values.Count < 2, CStr(values.Count), name)) = ReadValue(reader)
							End While
							Respond(response, database.Execute(CStr(values("0")), values), &HFF)
					End Select
				Catch failure As Exception
					Dim text = Encoding.Unicode.GetBytes(failure.Message)
					response.Write(CByte(&HAA))
					response.Write(CUShort(text.Length + 14))
					' Every failure goes out as error 50000 with class 16, whatever its cause,
					' where SQL Server gives each error its own number and severity.
					response.Write(50000)
					response.Write(New Byte() {1, 16}) ' state, class
					response.Write(CUShort(failure.Message.Length))
					response.Write(text)
					response.Write(New Byte() {0, 0, 1, 0, 0, 0}) ' server, procedure, line
					WriteDone(response, If(type = 3, &HFE, &HFD), 2, 0)
				End Try
				Send(stream, CType(response.BaseStream, MemoryStream).ToArray())
				message = ReadMessage(stream, type)
			End While
		Catch gone As IOException
			' The client closed the connection.
		End Try
	End Sub

	' Inside an RPC each statement ends in DONEINPROC and the call in DONEPROC.
	Private Shared Sub Respond(ByVal writer As BinaryWriter, ByVal results As List(Of StatementResult), ByVal doneToken As Byte)
		For Each result In results
			If result.Columns.Length > 0 Then
				writer.Write(CByte(&H81))
				writer.Write(CShort(result.Columns.Length))
				Dim types As New List(Of Byte())
				For i = 0 To result.Columns.Length - 1
					Dim column = i
					' A column whose values are all null is sent as nvarchar, where SQL Server
					' takes the type from the column itself.
					types.Add(Encode(If(result.Rows.Select(Function(row) row(column)).FirstOrDefault(Function(value) Not IsDBNull(value)), ""))(0))
					writer.Write(0)
					writer.Write(CShort(1)) ' nullable
					writer.Write(types(i))
					writer.Write(CByte(result.Columns(i).Length))
					writer.Write(Encoding.Unicode.GetBytes(result.Columns(i)))
				Next
				For Each row In result.Rows
					writer.Write(CByte(&HD1))
					For i = 0 To row.Length - 1
						writer.Write(If(Not IsDBNull(row(i)), Encode(row(i))(1), If(types(i)(0) = &HE7, New Byte() {&HFF, &HFF}, New Byte() {0})))
					Next
				Next
			End If
			WriteDone(writer, doneToken, &H11, result.Count)
		Next
		WriteDone(writer, If(doneToken = &HFF, &HFE, doneToken), 0, 0)
	End Sub

	' A value's TDS type and its data with the length in front. A column takes the type of its first
	' value: int, bigint, float, money, datetime, uniqueidentifier, else nvarchar.
	Private Shared Function Encode(ByVal value As Object) As Byte()()
		Select Case Type.GetTypeCode(value.GetType())
			' A Boolean is sent as a 4-byte int, where SQL Server sends a bit column as bit.
			Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.Boolean
				Return {New Byte() {&H26, 4}, Prefix(BitConverter.GetBytes(CInt(value)))}
			Case TypeCode.Int64
				Return {New Byte() {&H26, 8}, Prefix(BitConverter.GetBytes(CLng(value)))}
			Case TypeCode.Double
				Return {New Byte() {&H6D, 8}, Prefix(BitConverter.GetBytes(CDbl(value)))}
			Case TypeCode.Decimal
				Dim money = CLng(CDec(value) * 10000)
				Return {New Byte() {&H6E, 8}, Prefix(BitConverter.GetBytes(CInt(money >> 32)).Concat(BitConverter.GetBytes(CUInt(money And &HFFFFFFFFL))).ToArray())}
			Case TypeCode.DateTime
				Dim time = CDate(value)
				Return {New Byte() {&H6F, 8}, Prefix(BitConverter.GetBytes((time.Date - New DateTime(1900, 1, 1)).Days).Concat(BitConverter.GetBytes(CUInt(time.TimeOfDay.TotalMilliseconds * 0.3))).ToArray())}
		End Select
		If TypeOf value Is Guid Then Return {New Byte() {&H24, 16}, Prefix(CType(value, Guid).ToByteArray())}
		Dim text = Encoding.Unicode.GetBytes(value.ToString())
		Return {New Byte() {&HE7, &H40, &H1F}.Concat(Collation).ToArray(), BitConverter.GetBytes(CUShort(text.Length)).Concat(text).ToArray()}
	End Function

	Private Shared Function Prefix(ByVal data As Byte()) As Byte()
		Return New Byte() {CByte(data.Length)}.Concat(data).ToArray()
	End Function

	' The parameter types SqlClient sends for the plug-in's values: nvarchar and int.
	Private Shared Function ReadValue(ByVal reader As BinaryReader) As Object
		Dim type = reader.ReadByte()
		If type = &HE7 Then
			reader.ReadBytes(7)
			Dim length = reader.ReadUInt16()
			Return If(length = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(reader.ReadBytes(length))))
		ElseIf type = &H26 Then
			reader.ReadByte()
			Dim data = reader.ReadBytes(reader.ReadByte())
			Return If(data.Length = 0, DBNull.Value, If(data.Length = 8, BitConverter.ToInt64(data, 0), CObj(BitConverter.ToInt32(data, 0))))
		End If
		Throw New NotSupportedException("Parameter type " & type & " is not supported.")
	End Function

	Private Shared Sub WriteDone(ByVal writer As BinaryWriter, ByVal token As Byte, ByVal status As Short, ByVal count As Long)
		writer.Write(token)
		writer.Write(status)
		writer.Write(CShort(0))
		writer.Write(count)
	End Sub

	Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
		Dim message As New MemoryStream
		Dim header As Byte()
		Do
			header = ReadExactly(stream, 8)
			If header Is Nothing Then Return Nothing
			type = header(0)
			message.Write(ReadExactly(stream, header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
		Loop Until (header(1) And 1) = 1
		Return message.ToArray()
	End Function

	Private Shared Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
		Dim data(count - 1) As Byte
		Dim done = 0
		While done < count
			Dim read = stream.Read(data, done, count - done)
			If read = 0 Then Return Nothing
			done += read
		End While
		Return data
	End Function

	' Packets of at most 4096 bytes, the last one marked as the end of the message.
	Private Shared Sub Send(ByVal stream As Stream, ByVal data As Byte())
		Dim offset = 0
		Do
			Dim size = Math.Min(4088, data.Length - offset)
			stream.Write({4, CByte(If(offset + size = data.Length, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, 1, 0}, 0, 8)
			stream.Write(data, offset, size)
			offset += size
		Loop Until offset = data.Length
	End Sub
End Class
