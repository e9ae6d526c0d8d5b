' Stand-in for SQL Server: a console program that listens on 127.0.0.1:<port> only, speaks as
' much of the TDS protocol as Mono's System.Data.SqlClient uses for this program (PRELOGIN,
' LOGIN7, SQL batches and transaction-manager requests) and hands every statement, as given, to
' SQLite through Mono.Data.Sqlite. Credentials are not checked and nothing is encrypted.
' Start: mono SqlServerStandIn.exe <port> <database file> [<schema file>]
' The schema file runs once, when the database file is new.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServerStandIn

	'//TDSのパケット種別
	Private Const PACKET_SQL_BATCH As Byte = &H1
	Private Const PACKET_REPLY As Byte = &H4
	Private Const PACKET_TRANSACTION As Byte = &HE
	Private Const PACKET_LOGIN7 As Byte = &H10
	Private Const PACKET_PRELOGIN As Byte = &H12
	Private Const PACKET_SIZE As Integer = 4096

	'//DONEトークンの状態
	Private Const DONE_FINAL As UShort = &H0
	Private Const DONE_MORE As UShort = &H1
	Private Const DONE_ERROR As UShort = &H2
	Private Const DONE_COUNT As UShort = &H10

	'//照合順序 Latin1_General_CI_AS
	Private ReadOnly COLLATION() As Byte = {&H9, &H4, &HD0, &H0, &H34}

	Private m_databaseFile As String
	Private m_lastTransactionId As Long = 0

	Function Main(ByVal args() As String) As Integer
		If args.Length < 2 Then
			Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <port> <database file> [<schema file>]")
			Return 1
		End If
		m_databaseFile = Path.GetFullPath(args(1))
		If args.Length > 2 AndAlso Not File.Exists(m_databaseFile) Then
			Using con As SqliteConnection = OpenDatabase(), cmd As SqliteCommand = con.CreateCommand()
				cmd.CommandText = File.ReadAllText(args(2))
				cmd.ExecuteNonQuery()
			End Using
		End If

		Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
		listener.Start()
		Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & " over " & m_databaseFile)
		Do
			Dim client As TcpClient = listener.AcceptTcpClient()
			Dim worker As New Thread(Sub() Serve(client))
			worker.IsBackground = True
			worker.Start()
		Loop
	End Function

	Private Function OpenDatabase() As SqliteConnection
		Dim con As New SqliteConnection("Data Source=" & m_databaseFile)
		con.Open()
		Return con
	End Function

	''' <summary>
	''' 1接続分の要求を順に処理する(SQLite接続は接続ごとに1つ)
	''' </summary>
	Private Sub Serve(ByVal client As TcpClient)
		Dim transactionId As Long = 0
		Using con As SqliteConnection = OpenDatabase(), stream As NetworkStream = client.GetStream()
			Do
				Dim packetType As Byte
				Dim request() As Byte = ReadMessage(stream, packetType)
				If request Is Nothing Then Exit Do

				Dim reply As New MemoryStream
				Dim w As New BinaryWriter(reply, Encoding.Unicode)
				Select Case packetType
					Case PACKET_PRELOGIN
						'//VERSION(6バイト)とENCRYPTION(暗号化非対応)のみ
						w.Write(New Byte() {&H0, &H0, &HB, &H0, &H6, &H1, &H0, &H11, &H0, &H1, &HFF, _
											&HB, &H0, &H0, &H0, &H0, &H0, &H2})
					Case PACKET_LOGIN7
						'//データベース名はオフセット68、文字数70
						Dim database As String = Encoding.Unicode.GetString(request, BitConverter.ToUInt16(request, 68), BitConverter.ToUInt16(request, 70) * 2)
						Dim ack As New MemoryStream
						Dim a As New BinaryWriter(ack, Encoding.Unicode)
						a.Write(CByte(1))
						a.Write(New Byte() {&H74, &H0, &H0, &H4})
						WriteBVarChar(a, "SQLite")
						a.Write(New Byte() {&HB, &H0, &H0, &H0})
						WriteToken(w, &HAD, ack.ToArray())
						WriteEnvChange(w, 1, EncodeBVarChar(database), EncodeBVarChar(""))
						WriteDone(w, DONE_FINAL, 0)
					Case PACKET_SQL_BATCH
						'//ALL_HEADERSの後ろがSQL文
						Dim headersLength As Integer = BitConverter.ToInt32(request, 0)
						RunSql(con, Encoding.Unicode.GetString(request, headersLength, request.Length - headersLength), w, 0, Nothing, Nothing)
					Case PACKET_TRANSACTION
						Dim headersLength As Integer = BitConverter.ToInt32(request, 0)
						Dim emptyId() As Byte = {0}
						' Only begin (5), commit (7) and rollback (8) get tokens back. Any other
						' request, such as a save point, gets an empty reply. The isolation level
						' and transaction descriptor in the request are ignored, unlike SQL
						' Server.
						Select Case BitConverter.ToUInt16(request, headersLength)
							Case 5
								transactionId = Interlocked.Increment(m_lastTransactionId)
								RunSql(con, "BEGIN", w, 8, EncodeTransactionId(transactionId), emptyId)
							Case 7
								RunSql(con, "COMMIT", w, 9, emptyId, EncodeTransactionId(transactionId))
							Case 8
								RunSql(con, "ROLLBACK", w, 10, emptyId, EncodeTransactionId(transactionId))
						End Select
				End Select
				w.Flush()
				WriteMessage(stream, reply.ToArray())
			Loop
		End Using
	End Sub

	''' <summary>
	''' SQLをSQLiteで実行し、結果セット(列情報と行)、ENVCHANGE(envType>0のとき)、DONEを書く。
	''' 失敗したときはERRORトークンとDONE(エラー)だけを書く。
	''' </summary>
	Private Sub RunSql(ByVal con As SqliteConnection, ByVal sql As String, ByVal w As BinaryWriter, _
					   ByVal envType As Byte, ByVal newValue() As Byte, ByVal oldValue() As Byte)
		Dim result As New MemoryStream
		Dim r As New BinaryWriter(result, Encoding.Unicode)
		Try
			Using cmd As SqliteCommand = con.CreateCommand()
				cmd.CommandText = sql
				Using reader As SqliteDataReader = cmd.ExecuteReader()
					Do
						If reader.FieldCount > 0 Then WriteResultSet(reader, r)
					Loop While reader.NextResult()
					If envType > 0 Then WriteEnvChange(r, envType, newValue, oldValue)
					WriteDone(r, DONE_COUNT, Math.Max(reader.RecordsAffected, 0))
				End Using
			End Using
			r.Flush()
			w.Write(result.ToArray())
		Catch ex As Exception
			Dim err As New MemoryStream
			Dim e As New BinaryWriter(err, Encoding.Unicode)
			' Every failure is sent as error 50000, state 1 and class 16, carrying SQLite's
			' message, whereas SQL Server sends each error's own number, state and severity.
			e.Write(50000)
			e.Write(CByte(1))
			e.Write(CByte(16))
			e.Write(CUShort(ex.Message.Length))
			e.Write(Encoding.Unicode.GetBytes(ex.Message))
			WriteBVarChar(e, "SQLite")
			WriteBVarChar(e, "")
			e.Write(1)
			WriteToken(w, &HAA, err.ToArray())
			WriteDone(w, DONE_ERROR, 0)
		End Try
	End Sub

	''' <summary>
	''' 結果セット: 整数だけの列はbigint、それ以外はnvarcharとして返す
	''' </summary>
	Private Sub WriteResultSet(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter)
		Dim rows As New List(Of Object())
		Dim integerColumn(reader.FieldCount - 1) As Boolean
		For i As Integer = 0 To reader.FieldCount - 1
			integerColumn(i) = True
		Next
		While reader.Read()
			Dim values(reader.FieldCount - 1) As Object
			reader.GetValues(values)
			For i As Integer = 0 To values.Length - 1
				If Not IsDBNull(values(i)) AndAlso Not (TypeOf values(i) Is Long OrElse TypeOf values(i) Is Integer) Then
					integerColumn(i) = False
				End If
			Next
			rows.Add(values)
		End While

		w.Write(CByte(&H81))
		w.Write(CUShort(reader.FieldCount))
		For i As Integer = 0 To reader.FieldCount - 1
			w.Write(0)
			w.Write(CUShort(1))
			' Column types come from the values returned, not from the declared columns as in SQL
			' Server. A column holding only integers or nulls, including one with no rows at all,
			' is sent as a nullable 8-byte integer. Any other column is sent as nvarchar(4000)
			' text.
			If integerColumn(i) Then
				w.Write(New Byte() {&H26, 8})
			Else
				w.Write(CByte(&HE7))
				w.Write(CUShort(8000))
				w.Write(COLLATION)
			End If
			WriteBVarChar(w, reader.GetName(i))
		Next

		For Each values() As Object In rows
			w.Write(CByte(&HD1))
			For i As Integer = 0 To values.Length - 1
				If IsDBNull(values(i)) Then
					If integerColumn(i) Then w.Write(CByte(0)) Else w.Write(UShort.MaxValue)
				ElseIf integerColumn(i) Then
					w.Write(CByte(8))
					w.Write(CLng(values(i)))
				Else
					Dim text() As Byte = Encoding.Unicode.GetBytes(values(i).ToString())
					w.Write(CUShort(text.Length))
					w.Write(text)
				End If
			Next
		Next
		WriteDone(w, DONE_COUNT Or DONE_MORE, rows.Count)
	End Sub

	Private Function EncodeBVarChar(ByVal text As String) As Byte()
		Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
	End Function

	Private Function EncodeTransactionId(ByVal transactionId As Long) As Byte()
		Return New Byte() {8}.Concat(BitConverter.GetBytes(transactionId)).ToArray()
	End Function

	Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
		w.Write(EncodeBVarChar(text))
	End Sub

	Private Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal body() As Byte)
		w.Write(token)
		w.Write(CUShort(body.Length))
		w.Write(body)
	End Sub

	Private Sub WriteEnvChange(ByVal w As BinaryWriter, ByVal envType As Byte, ByVal newValue() As Byte, ByVal oldValue() As Byte)
		WriteToken(w, &HE3, New Byte() {envType}.Concat(newValue).Concat(oldValue).ToArray())
	End Sub

	Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As UShort, ByVal rowCount As Long)
		w.Write(CByte(&HFD))
		w.Write(status)
		w.Write(CUShort(0))
		w.Write(rowCount)
	End Sub

	''' <summary>
	''' 複数パケットにまたがる要求を1つにつなげる。接続が閉じたときはNothing
	''' </summary>
	Private Function ReadMessage(ByVal stream As Stream, ByRef packetType As Byte) As Byte()
		Dim message As New MemoryStream
		Dim header(7) As Byte
		Do
			If Not ReadFully(stream, header) Then Return Nothing
			packetType = header(0)
			Dim body(header(2) * 256 + header(3) - 9) As Byte
			If Not ReadFully(stream, body) Then Return Nothing
			message.Write(body, 0, body.Length)
		Loop While (header(1) And 1) = 0
		Return message.ToArray()
	End Function

	Private Function ReadFully(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
		Dim done As Integer = 0
		While done < buffer.Length
			Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
			If count = 0 Then Return False
			done += count
		End While
		Return True
	End Function

	Private Sub WriteMessage(ByVal stream As Stream, ByVal message() As Byte)
		Dim offset As Integer = 0
		Dim packetId As Byte = 1
		Do
			Dim count As Integer = Math.Min(PACKET_SIZE - 8, message.Length - offset)
			Dim last As Boolean = (offset + count = message.Length)
			Dim header() As Byte = {PACKET_REPLY, If(last, CByte(1), CByte(0)), CByte((count + 8) >> 8), CByte((count + 8) And &HFF), 0, 0, packetId, 0}
			stream.Write(header, 0, 8)
			stream.Write(message, offset, count)
			offset += count
			packetId = CByte((packetId + 1) And &HFF)
			If last Then Exit Do
		Loop
	End Sub

End Module
