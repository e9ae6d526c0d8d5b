Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' A cabinet folder, and the SQL Server stand-in on a free loopback port over a new database
''' made from src/schema.sql, shared by the job tests.
''' </summary>
Public Class CabinetAndDatabase
	Implements IDisposable

	''' <summary>
	''' Each fixture gets a new folder under the temp path. It holds the cabinet, the database file
	''' and every test's run folders, and Dispose deletes it whole.
	''' </summary>
	Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ridoc-tests-" & Guid.NewGuid().ToString("N"))
	Public ReadOnly Cabinet As String = Path.Combine(Root, "cabinet")
	Public ReadOnly DatabaseFile As String = Path.Combine(Root, "nais.db")
	Public ReadOnly SqlServer As String
	Private ReadOnly m_standIn As Process

	Public Sub New()
		' Folder A holds document D1 and folder B with D5, and C is an empty folder. D2 has no PDF
		' section and D3 has status 0, and neither appears in the whole-cabinet rows the tests
		' expect.
		AddDocument("A/D1", "N1", "Doc1", 1, "s1.pdf", "s2.txt", "s3.pdf")
		AddDocument("A/B/D5", "N5", "Doc5", 1, "w.pdf")
		Directory.CreateDirectory(Path.Combine(Cabinet, "C"))
		AddDocument("D2", "N2", "NoPdf", 1, "x.txt")
		AddDocument("D3", "N3", "Draft", 0, "y.pdf", "y.PDF")
		AddDocument("D4", "N4", "Doc4", 1, "z.pdf")

		Dim probe As New TcpListener(IPAddress.Loopback, 0)
		probe.Start()
		Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
		probe.Stop()
		SqlServer = "127.0.0.1," & port

		Dim here As String = AppDomain.CurrentDomain.BaseDirectory
		' schema.sql is looked for four folders above the folder the test binaries run from.
		Dim schema As String = Path.Combine(here, "..", "..", "..", "..", "src", "schema.sql")
		m_standIn = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(here, "SqlServerStandIn.exe"), port, DatabaseFile, schema)) With {.UseShellExecute = False})
		For i As Integer = 1 To 100
			Try
				Using client As New TcpClient("127.0.0.1", port)
				End Using
				Exit For
			Catch ex As SocketException
				Threading.Thread.Sleep(100)
			End Try
		Next
	End Sub

	Private Sub AddDocument(ByVal id As String, ByVal number As String, ByVal name As String, ByVal status As Integer, ByVal ParamArray sections() As String)
		Dim folder As String = Path.Combine(Cabinet, id)
		Directory.CreateDirectory(folder)
		' Writes the number=, name= and status= lines the cabinet stub reads. Each section file's
		' text names the section, so a test can tell which section was saved where.
		File.WriteAllText(Path.Combine(folder, "document.txt"), "number=" & number & vbLf & "name=" & name & vbLf & "status=" & status & vbLf)
		For Each section As String In sections
			File.WriteAllText(Path.Combine(folder, section), "content of " & section)
		Next
	End Sub

	''' <summary>
	''' Rows of a query on the stand-in's database file, each as its columns joined by '|'.
	''' </summary>
	Public Function Query(ByVal sql As String) As List(Of String)
		Dim rows As New List(Of String)
		Using con As New SqliteConnection("Data Source=" & DatabaseFile)
			con.Open()
			Using cmd As SqliteCommand = con.CreateCommand()
				cmd.CommandText = sql
				Using reader As SqliteDataReader = cmd.ExecuteReader()
					While reader.Read()
						Dim values(reader.FieldCount - 1) As Object
						reader.GetValues(values)
						rows.Add(String.Join("|", values))
					End While
				End Using
			End Using
		End Using
		Return rows
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		m_standIn.Kill()
		Directory.Delete(Root, True)
	End Sub

End Class

Public Class JobTests
	Implements IClassFixture(Of CabinetAndDatabase)

	Private ReadOnly m As CabinetAndDatabase
	Private ReadOnly m_saveDirectory As String
	Private ReadOnly m_logDirectory As String

	Public Sub New(ByVal fixture As CabinetAndDatabase)
		m = fixture
		' xUnit builds a new instance for each test, so each test gets its own save and log
		' folders. The database is shared through the fixture, so both work tables are emptied
		' first.
		Dim run As String = Path.Combine(m.Root, Guid.NewGuid().ToString("N"))
		m_saveDirectory = Path.Combine(run, "pdf")
		m_logDirectory = Path.Combine(run, "log")
		m.Query("DELETE FROM W_DOC_RIDOC")
		m.Query("DELETE FROM W_DOC_RIDOC_FILE")
	End Sub

	Private Function RunMain(ByVal taskId As String, ByVal ridocID As String, _
							 Optional ByVal nodeLevel As String = "0", Optional ByVal nodeNo As String = "0", _
							 Optional ByVal serverUrl As String = Nothing, Optional ByVal saveDirectory As String = Nothing, _
							 Optional ByVal sqlServer As String = Nothing) As Integer
		' Main's fifteen arguments in order. The last one, S1, is the session id the file rows are
		' checked against.
		Return Global.RidocDataToTallatro.RidocDataToTallatro.Main(New String() {taskId, If(serverUrl, m.Cabinet), "user", "password", "", _
			If(saveDirectory, m_saveDirectory), If(sqlServer, m.SqlServer), "sa", "password", "db", ridocID, nodeLevel, nodeNo, m_logDirectory, "S1"})
	End Function

	Private Function DocRows() As List(Of String)
		Return m.Query("SELECT ノードレベル,ノード番号,親ノード番号,フォルダ区分,文書番号,文章タイトル,RidocID FROM W_DOC_RIDOC ORDER BY ノードレベル,ノード番号")
	End Function

	<Fact>
	Public Sub OtherThanFifteenArgumentsReturns998()
		' New String(13) {} has upper bound 13, so it passes 14 arguments.
		Assert.Equal(998, Global.RidocDataToTallatro.RidocDataToTallatro.Main(New String(13) {}))
	End Sub

	<Fact>
	Public Sub Task0WithBlankIdWritesTheWholeCabinet()
		Assert.Equal(0, RunMain("0", ""))
		' Rows are level|number|parent|folder flag|document number|title|id. B is node 1 of level
		' 2, so D5 on level 3 has parent 1.
		Assert.Equal(New String() {"1|1|0|1|A||A", "1|2|0|1|C||C", "1|3|0|0|N4|Doc4|D4", "2|1|1|1|B||A/B", "2|2|1|0|N1|Doc1|A/D1", "3|1|1|0|N5|Doc5|A/B/D5"}, DocRows())
	End Sub

	<Fact>
	Public Sub Task0WithFolderIdReplacesItsSubtreeNumberingAfterTheStoredMaximum()
		Assert.Equal(0, RunMain("0", ""))
		Assert.Equal(0, RunMain("0", "A", "1", "1"))
		' Re-running for A as level 1 node 1 keeps A's row and replaces its subtree. Level 2 held
		' numbers up to 2, so B and D1 become 3 and 4. D5 becomes 2 on level 3, with B's new
		' number 3 as its parent.
		Assert.Equal(New String() {"1|1|0|1|A||A", "1|2|0|1|C||C", "1|3|0|0|N4|Doc4|D4", "2|3|1|1|B||A/B", "2|4|1|0|N1|Doc1|A/D1", "3|2|3|0|N5|Doc5|A/B/D5"}, DocRows())
	End Sub

	<Fact>
	Public Sub Task1SavesThePdfSectionsAndReplacesTheSessionsRows()
		Assert.Equal(0, RunMain("1", "A/D1"))
		' The second run replaces session S1's rows, so two rows remain. They are the PDF sections
		' s1 and s3 as file numbers 1 and 2, with s2.txt skipped.
		Assert.Equal(0, RunMain("1", "A/D1"))

		Dim rows As List(Of String) = m.Query("SELECT セッションID,RidocID,ファイル番号,ファイル名,ファイルフルパス FROM W_DOC_RIDOC_FILE ORDER BY ファイル番号")
		Assert.Equal(2, rows.Count)
		For Each row As String In rows
			Dim columns() As String = row.Split("|"c)
			Assert.Equal("S1|A/D1", columns(0) & "|" & columns(1))
			' A run in the same second as the one before finds the name taken and adds the file number.
			Assert.Matches("^s" & (2 * CInt(columns(2)) - 1) & "_\d{14}(_" & columns(2) & ")?\.pdf$", columns(3))
			' The full path is expected with a backslash before the file name, whatever the
			' platform.
			Assert.Equal(m_saveDirectory & "\" & columns(3), columns(4))
			Assert.Equal("content of s" & (2 * CInt(columns(2)) - 1) & ".pdf", File.ReadAllText(Path.Combine(m_saveDirectory, columns(3))))
		Next

		' The two runs write their logs in the same second or in two seconds next to each other.
		Dim insertLog As String = Directory.GetFiles(m_logDirectory, "insertSQL_*_1.SQL").Max()
		Assert.Contains("INSERT INTO W_DOC_RIDOC_FILE(セッションID", File.ReadAllText(insertLog, Text.Encoding.GetEncoding("shift_jis")))
		Assert.NotEmpty(Directory.GetFiles(m_logDirectory, "deleteSQL_*_1.SQL"))

		' Two PDF sections with one name are saved as two files.
		Assert.Equal(0, RunMain("1", "D3"))
		Dim contents As New List(Of String)
		For Each name As String In m.Query("SELECT ファイル名 FROM W_DOC_RIDOC_FILE ORDER BY ファイル番号")
			contents.Add(File.ReadAllText(Path.Combine(m_saveDirectory, name)))
		Next
		' Ordinal order puts 'P' before 'p', so y.PDF is section 1 and its file comes first.
		Assert.Equal(New String() {"content of y.PDF", "content of y.pdf"}, contents)
	End Sub

	<Theory>
	<InlineData("0")>
	<InlineData("1")>
	Public Sub AServerUrlThatIsNoCabinetReturns2(ByVal taskId As String)
		' The cabinet stub's Connect throws for a missing folder. Both tasks return 2 and make no
		' save folder.
		Assert.Equal(2, RunMain(taskId, "A/D1", serverUrl:=Path.Combine(m.Root, "no-cabinet")))
		Assert.False(Directory.Exists(m_saveDirectory))
	End Sub

	<Fact>
	Public Sub ErrorPathsReturnTheirCodes()
		' A/B is a folder, not a document.
		Assert.Equal(4, RunMain("1", "A/B"))
		Assert.Equal(3, RunMain("1", "A/D1", saveDirectory:=""))
		' Port 1 on loopback is expected to have no listener. Task 0 gives 5 with a blank id but 4
		' with a folder id.
		Assert.Equal(5, RunMain("0", "", sqlServer:="127.0.0.1,1"))
		Assert.Equal(4, RunMain("0", "A", "1", "1", sqlServer:="127.0.0.1,1"))
		' None of these failing runs leaves a W_DOC_RIDOC row.
		Assert.Empty(DocRows())
	End Sub

End Class
