' Copies a folder and document tree, or one document's PDF sections, from the Rsn document service
' into SQL Server work tables, and writes each SQL statement it runs to a log file.
' GetDocAndUpdateSQLServer and GetPDFFile are the two entry points; both log in through Connect on
' first use and reuse the cached cabinet handle afterwards. The tree path can call getMaxNodeNo
' first to seed htNodeNo. It then runs AnalizeFolder to fill arrDOCSQLData, htDeleteData and
' htNodeNo, and updateSQLServerForGetDoc deletes the affected subtrees and reinserts rows in one
' transaction. The PDF path writes each section to disk, fills arrFILESQLData and hands it to
' updateSQLServerForPDF. After Dispose both entry points return 999.
Imports jp.co.ricoh.ridoc.smartnavi
Imports jp.co.ricoh.ridoc.smartnavi.model
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' RidocからNaisへデータを移行するアプリ
''' </summary>
''' <remarks></remarks>
Public Class AccessToRidoc

	''' <summary>
	''' Created with the instance; both entry points return 999 once Dispose has set it to Nothing.
	''' </summary>
	Protected m_ridocSystem As New RsnSystem  '//Ridocシステムハンドル
	''' <summary>
	''' Set by Connect and kept across calls; while it is Nothing the next entry-point call logs in
	''' first, and Dispose calls Disconnect only when it is set.
	''' </summary>
	Protected m_ridocCabinet As jp.co.ricoh.ridoc.smartnavi.model.RsnCabinet  '//Ridocキャビネットハンドル

	''' <summary>
	''' フォルダ、文書一覧を格納する配列
	''' </summary>
	''' <remarks></remarks>
	Protected Structure DOCSQLData
		''' <summary>
		''' nodeLevel is the depth counted from the analysed parent's level, nodeNo is a sequence
		''' number per level, and parentNodeNo is the nodeNo of the parent one level up.
		''' </summary>
		Dim nodeLevel As Integer     'ノードレベル
		Dim nodeNo As Integer     'ノード番号
		Dim parentNodeNo As Integer     '親ノード番号
		''' <summary>
		''' Text "1" for a folder and "0" for a document.
		''' </summary>
		Dim folderFlg As String     'フォルダ区分
		''' <summary>
		''' Holds the folder name for folders and the document's "number" property for documents.
		''' </summary>
		Dim docNo As String     '文書番号
		''' <summary>
		''' Left empty for folders; the document's "name" property otherwise.
		''' </summary>
		Dim docTitle As String     '文章タイトル
		Dim ridocID As String     'RidocID
	End Structure
	''' <summary>
	''' フォルダ、文書一覧を格納する配列
	''' </summary>
	''' <remarks></remarks>
	Protected arrDOCSQLData As New ArrayList

	''' <summary>
	''' PDFファイル一覧を格納する配列
	''' </summary>
	''' <remarks></remarks>
	Protected Structure FILESQLData
		''' <summary>
		''' fileNo counts only sections that produced a file, starting at 1.
		''' </summary>
		Dim ridocID As String
		Dim fileNo As Integer
		Dim fileName As String
		''' <summary>
		''' Full path under saveDirectory after its trailing backslash was removed.
		''' </summary>
		Dim filePath As String
	End Structure
	''' <summary>
	''' PDFファイル一覧を格納する配列
	''' </summary>
	''' <remarks></remarks>
	Protected arrFILESQLData As New ArrayList

	''' <summary>
	''' Naisで削除するデータを格納するHashTable
	''' 削除キー[5桁(ノードレベル)][5桁(親ノード番号)]
	''' </summary>
	''' <remarks></remarks>
	Protected htDeleteData As New Hashtable

	''' <summary>
	''' 指定されたノードレベルのノード番号(連番)を保持するHashTable
	''' キー=ノードレベル
	''' </summary>
	''' <remarks></remarks>
	Protected htNodeNo As New Hashtable

	''' <summary>
	''' デストラクタ
	''' </summary>
	''' <remarks></remarks>
	Public Sub Dispose()
		' Any exception is swallowed, so a failure never reaches the caller, and a throw midway
		' leaves the later fields as they were.
		Try
			If Not m_ridocCabinet Is Nothing Then
				' The handle is cleared before Disconnect, and Disconnect runs only when a login
				' took place.
				m_ridocCabinet = Nothing
				m_ridocSystem.Disconnect()
			End If
			' With this Nothing, any later call to either entry point returns 999.
			m_ridocSystem = Nothing
			arrDOCSQLData.Clear()
			arrFILESQLData.Clear()
			htDeleteData.Clear()
			htNodeNo.Clear()
			arrDOCSQLData = Nothing
			arrFILESQLData = Nothing
			htDeleteData = Nothing
			htNodeNo = Nothing
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Ridoc上のデータを取得し、NaisのSQLServerを更新する
	''' </summary>
	''' <param name="serverUrl"></param>
	''' <param name="userName"></param>
	''' <param name="passWord"></param>
	''' <param name="domainName"></param>
	''' <param name="saveDirectory"></param>
	''' <param name="sqlServer"></param>
	''' <param name="sqlUser"></param>
	''' <param name="sqlPassword"></param>
	''' <param name="sqlDatabaseName"></param>
	''' <param name="ridocID"></param>
	''' <param name="nodeLevel"></param>
	''' <param name="nodeNo"></param>
	''' <param name="logDirectory"></param>
	''' <returns>0:成功 2:ログインエラー 4:データ取得エラー 5:DB更新エラー 999:未接続</returns>
	''' <remarks></remarks>
	Public Function GetDocAndUpdateSQLServer(ByVal serverUrl As String, _
											 ByVal userName As String, _
											 ByVal passWord As String, _
											 ByVal domainName As String, _
											 ByVal saveDirectory As String, _
											 ByVal sqlServer As String, _
											 ByVal sqlUser As String, _
											 ByVal sqlPassword As String, _
											 ByVal sqlDatabaseName As String, _
											 ByVal ridocID As String, _
											 ByVal nodeLevel As Integer, _
											 ByVal nodeNo As Integer, _
											 ByVal logDirectory As String) As Integer
		If Not m_ridocSystem Is Nothing Then

			'//彩御蔵に明示的にログイン
			If m_ridocCabinet Is Nothing Then
				Try
					' Connect reports failure as False, and the Catch also maps a throw to 2.
					' Login happens only while no cabinet handle is cached.
					If Not Connect(serverUrl, userName, passWord, domainName) Then Return 2
				Catch ex As Exception
					Return 2
				End Try
			End If

			'//フィールドクリア
			arrDOCSQLData.Clear()
			' These and arrDOCSQLData are reset so a second call on the same instance starts its
			' numbering and deletion keys fresh.
			arrFILESQLData.Clear()
			htDeleteData.Clear()
			htNodeNo.Clear()

			Try
				'//フォルダ、文書取得対象があるか？
				Dim targetFolder As jp.co.ricoh.ridoc.smartnavi.model.RsnFolder = Nothing
				' Zero level and node number make the cabinet root the parent, so top-level
				' entries become level 1 under parent 0.
				Dim targetNodeLevel As Integer = 0
				Dim targetNodeNo As Integer = 0

				' A blank ID, or an ID that GetFolder resolves to Nothing, falls through to
				' analysing the whole cabinet with htNodeNo empty, so numbering starts at 1 on
				' every level.
				If ridocID.Trim <> "" Then
					'//ターゲットフォルダを取得
					targetFolder = m_ridocSystem.GetFolder(ridocID)
					If Not targetFolder Is Nothing Then
						' The caller's nodeLevel and nodeNo are used as this folder's position;
						' its children are written at nodeLevel+1 under parent nodeNo.
						targetNodeLevel = nodeLevel
						targetNodeNo = nodeNo

						'//HashTable初期化用に指定されたノードレベルの最大ノード番号を取得
						'//対象ファイルがフォルダの場合ここで初期化されるのは指定されたフォルダ配下のみ
						If Not getMaxNodeNo(sqlServer, sqlUser, sqlPassword, sqlDatabaseName, logDirectory) Then Return 4
					End If

				End If
				'//フォルダ配下を解析し、フォルダ構成を取得
				AnalizeFolder(targetFolder, targetNodeLevel, targetNodeNo)

			Catch ex As Exception
				' Any failure while reading the tree returns 4 before the database is touched.
				Return 4
			End Try

			Try
				'//Naisのデータを更新
				If Not updateSQLServerForGetDoc(sqlServer, sqlUser, sqlPassword, sqlDatabaseName, logDirectory) Then
					Return 5
				End If

			Catch ex As Exception
				Return 5
			End Try

		Else
			Return 999
		End If

		' Also reached when nothing qualified and the database was left unchanged.
		Return 0

	End Function


	''' <summary>
	''' Ridoc上のPDFファイルを取得し、NaisのSQLServerを更新する
	''' </summary>
	''' <param name="serverUrl"></param>
	''' <param name="userName"></param>
	''' <param name="passWord"></param>
	''' <param name="domainName"></param>
	''' <param name="saveDirectory"></param>
	''' <param name="sqlServer"></param>
	''' <param name="sqlUser"></param>
	''' <param name="sqlPassword"></param>
	''' <param name="sqlDatabaseName"></param>
	''' <param name="ridocID"></param>
	''' <param name="logDirectory"></param>
	''' <returns>0:成功 2:ログインエラー 3:フォルダ作成エラー 4:データ取得エラー 5:DB更新エラー 999:未接続</returns>
	''' <remarks></remarks>
	Public Function GetPDFFile(ByVal serverUrl As String, _
							 ByVal userName As String, _
							 ByVal passWord As String, _
							 ByVal domainName As String, _
							 ByVal saveDirectory As String, _
							 ByVal sqlServer As String, _
							 ByVal sqlUser As String, _
							 ByVal sqlPassword As String, _
							 ByVal sqlDatabaseName As String, _
							 ByVal ridocID As String, _
							 ByVal logDirectory As String, _
							 ByVal sessionID As String) As Integer

		If Not m_ridocSystem Is Nothing Then
			'//彩御蔵に明示的にログイン
			If m_ridocCabinet Is Nothing Then
				Try
					If Not Connect(serverUrl, userName, passWord, domainName) Then Return 2
				Catch ex As Exception
					Return 2
				End Try
			End If

			'//PDFファイル出力先フォルダ作成
			Try
				' An empty saveDirectory makes Substring throw, which the Catch turns into 3. Only
				' one trailing backslash is removed.
				If saveDirectory.Substring(saveDirectory.Length - 1) = "\" Then
					saveDirectory = saveDirectory.Substring(0, saveDirectory.Length - 1)
				End If
				If Not Directory.Exists(saveDirectory) Then
					Directory.CreateDirectory(saveDirectory)
				End If
			Catch ex As Exception
				Return 3
			End Try


			Dim ridocDoc As jp.co.ricoh.ridoc.smartnavi.model.RsnDocument = Nothing
			Dim listSection As List(Of jp.co.ricoh.ridoc.smartnavi.model.RsnSection) = Nothing
			Dim nowDate As Date

			Try
				'//文書ID,セッションIDからRidoc上のPDFファイルを取得
				nowDate = DateTime.Now
				arrFILESQLData.Clear()
				ridocDoc = m_ridocSystem.GetDocument(ridocID)
				listSection = ridocDoc.GetSectionList()

				' Counts only sections that yield a file, so the numbers run 1, 2, 3 without gaps.
				Dim fileNo As Integer = 1
				For Each ridocSection As jp.co.ricoh.ridoc.smartnavi.model.RsnSection In listSection
					If ridocSection.existPDF = True Then

						Dim fileData As FILESQLData
						fileData.ridocID = ridocID
						'//ファイル名はセクション名+追加日時とする
						fileData.fileName = ridocSection.name.Trim & "_" & nowDate.ToString("yyyyMMddHHmmss") & ".pdf"
						fileData.fileNo = fileNo
						fileData.filePath = saveDirectory.Trim & "\" & fileData.fileName
						'//同名のファイルがあればファイル番号を付ける
						If File.Exists(fileData.filePath) Then
							' Example: two sections both named Main give Main_<stamp>.pdf for file
							' 1 and, because that file now exists, Main_<stamp>_2.pdf for file 2.
							' The suffixed name is not checked again.
							fileData.fileName = ridocSection.name.Trim & "_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & fileNo.ToString & ".pdf"
							fileData.filePath = saveDirectory.Trim & "\" & fileData.fileName
						End If

						' FileMode.Create replaces any file at this path. The Finally closes the
						' stream even when ReadSectionData throws, but the partly written file
						' stays on disk.
						Dim writeStrm As Stream = New FileStream(fileData.filePath, FileMode.Create, FileAccess.Write)
						Try
							ridocDoc.ReadSectionData(ridocSection.sectionNo, RsnDocument.OPTION_PDF, writeStrm)
						Finally
							writeStrm.Close()
						End Try
						writeStrm.Dispose()
						writeStrm = Nothing

						' A row is recorded only after its file was written.
						arrFILESQLData.Add(fileData)

						fileNo += 1

					End If
				Next

			Catch ex As Exception
				' A failure on any section returns 4 without touching the database, while files
				' written for earlier sections remain.
				Return 4
			End Try

			Try
				'//Naisのデータを更新
				If Not updateSQLServerForPDF(sqlServer, sqlUser, sqlPassword, sqlDatabaseName, logDirectory, sessionID) Then
					Return 5
				End If

			Catch ex As Exception
				Return 5
			End Try

		Else
			Return 999
		End If

		Return 0

	End Function

	''' <summary>
	''' Ridoc接続(ログイン)処理
	''' </summary>
	''' <param name="serverUrl"></param>
	''' <param name="userName"></param>
	''' <param name="passWord"></param>
	''' <param name="domainName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Function Connect(ByVal serverUrl As String, _
							 ByVal userName As String, _
							 ByVal passWord As String, _
							 ByVal domainName As String) As Boolean

		Try
			' An empty domain selects the three-argument overload. The returned cabinet is cached
			' for AnalizeFolder and later calls.
			If domainName = String.Empty Then
				m_ridocCabinet = m_ridocSystem.Connect(serverUrl, userName, passWord)
			Else
				m_ridocCabinet = m_ridocSystem.Connect(serverUrl, userName, passWord, domainName)
			End If

		Catch ex As Exception
			' Login exceptions become False, which both entry points report as 2.
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' フォルダ解析処理
	''' </summary>
	''' <param name="parentFolder">解析するフォルダ(Nothingの場合キャビネットのルートフォルダを対象とする)</param>
	''' <param name="parentNodeLevel">親フォルダのノードレベル</param>
	''' <param name="parentNodeNo">親フォルダのノード番号</param>
	''' <remarks></remarks>
	Protected Sub AnalizeFolder(ByVal parentFolder As jp.co.ricoh.ridoc.smartnavi.model.RsnFolder, _
								ByVal parentNodeLevel As Integer, _
								ByVal parentNodeNo As Integer)

		Dim listFolder As List(Of jp.co.ricoh.ridoc.smartnavi.model.RsnFolder) = Nothing
		Dim listDoc As List(Of jp.co.ricoh.ridoc.smartnavi.model.RsnDocument) = Nothing

		' Nothing stands for the cabinet root, used by the whole-cabinet run.
		If Not parentFolder Is Nothing Then
			listFolder = parentFolder.GetFolderList
			listDoc = parentFolder.GetDocumentList
		Else
			listFolder = m_ridocCabinet.GetFolderList
			listDoc = m_ridocCabinet.GetDocumentList
		End If


		Dim nodeNo As Integer

		' Children sit one level below the parent. nodeNo is shared by the folder and document
		' loops and is reassigned before each use.
		Dim nodeLevel As Integer = parentNodeLevel + 1

		'//フォルダ一覧を解析
		For Each subFolder As jp.co.ricoh.ridoc.smartnavi.model.RsnFolder In listFolder

			'//フォルダのノード番号を求める
			'//ノード番号はノードレベル毎の連番+フォルダ⇒文書の順である
			If htNodeNo.ContainsKey(nodeLevel) Then
				' Numbers run per level across the whole run, not per parent, and are given depth
				' first. Example from the root: folders A and B and document d, with A holding
				' document x, give A level 1 number 1, x level 2 number 1 under parent 1, B level
				' 1 number 2 and d level 1 number 3. When getMaxNodeNo seeded htNodeNo, each count
				' continues after the table's maximum.
				nodeNo = CType(htNodeNo.Item(nodeLevel), Integer) + 1
				'//単に上書きする
				htNodeNo.Item(nodeLevel) = nodeNo
			Else
				'//存在しない
				'最初の要素となる
				nodeNo = 1
				htNodeNo.Add(nodeLevel, nodeNo)
			End If

			'//フォルダ情報を送信データ格納用配列に追加
			'//送信データは親ノード番号でソートされる＆直列で受信するため追加の順序を上記の並び順にする（フォルダ⇒文書）
			Dim sqlData As DOCSQLData

			sqlData.nodeLevel = nodeLevel
			sqlData.nodeNo = nodeNo
			sqlData.parentNodeNo = parentNodeNo
			sqlData.folderFlg = "1"
			sqlData.docNo = CType(subFolder.GetPropertyValue("name"), String)
			sqlData.docTitle = ""
			sqlData.ridocID = CType(subFolder.GetPropertyValue("id"), String)

			' The folder's row is added before recursing, so every parent comes before its
			' descendants in arrDOCSQLData.
			arrDOCSQLData.Add(sqlData)

			'//サブフォルダのNaisもろとも消してしまう削除キー追加
			Dim deleteKey As String = nodeLevel.ToString.PadLeft(5, "0"c) & parentNodeNo.ToString.PadLeft(5, "0"c)

			'// HashTableにデータを追加します
			If (Not htDeleteData.ContainsKey(deleteKey)) Then
				' Example: level 2 under parent 1 gives key 0000200001. updateSQLServerForGetDoc
				' splits the key back at five digits, so both numbers must stay below 100000.
				' Duplicates are skipped, so one key covers all siblings.
				htDeleteData.Add(deleteKey, "")
			End If

			'//更に下層を再帰的に解析
			AnalizeFolder(subFolder, nodeLevel, nodeNo)

		Next

		'//文書一覧を解析
		For Each doc As jp.co.ricoh.ridoc.smartnavi.model.RsnDocument In listDoc
			'//PDFファイルを持っている場合のみNaisに反映させる
			Dim existPDF As Boolean = False
			Dim listSection As List(Of jp.co.ricoh.ridoc.smartnavi.model.RsnSection) = Nothing
			' All sections are scanned even after one with a PDF is found.
			listSection = doc.GetSectionList()
			For Each section As jp.co.ricoh.ridoc.smartnavi.model.RsnSection In listSection
				If section.existPDF = True Then
					existPDF = True
				End If
			Next

			'//ステータスが完了
			If CType(doc.GetPropertyValue("status"), Long) = RsnDocumentProperty.DOCUMENT_STATUS_COMPLETE Then

				' A document that is not complete or has no PDF section gets no row, no deletion
				' key and no node number.
				If existPDF = True Then

					'//文書のノード番号を求める
					'//ノード番号はノードレベル毎の連番+フォルダ⇒文書の順である
					If htNodeNo.ContainsKey(nodeLevel) Then
						nodeNo = CType(htNodeNo.Item(nodeLevel), Integer) + 1
						'//単に上書きする
						htNodeNo.Item(nodeLevel) = nodeNo
					Else
						'//存在しない
						'最初の要素となる
						nodeNo = 1
						htNodeNo.Add(nodeLevel, nodeNo)
					End If


					'//文書情報を送信データ格納用配列に追加
					'//送信データは親ノード番号でソートされる＆直列で受信するため追加の順序を上記の並び順にする（フォルダ⇒文書）
					Dim sqlData As DOCSQLData

					sqlData.nodeLevel = nodeLevel
					sqlData.nodeNo = nodeNo
					sqlData.parentNodeNo = parentNodeNo
					sqlData.folderFlg = "0"
					sqlData.docNo = CType(doc.GetPropertyValue("number"), String)
					sqlData.docTitle = CType(doc.GetPropertyValue("name"), String)
					sqlData.ridocID = CType(doc.GetPropertyValue("id"), String)

					arrDOCSQLData.Add(sqlData)

					'//文書のNaisもろとも消してしまう削除キー追加
					Dim deleteKey As String = nodeLevel.ToString.PadLeft(5, "0"c) & parentNodeNo.ToString.PadLeft(5, "0"c)

					'// HashTableにデータを追加します
					If (Not htDeleteData.ContainsKey(deleteKey)) Then
						htDeleteData.Add(deleteKey, "")
					End If

				End If

			End If

		Next

	End Sub


	''' <summary>
	''' Naisのデータを更新
	''' </summary>
	''' <param name="server"></param>
	''' <param name="userId"></param>
	''' <param name="password"></param>
	''' <param name="databaseName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Function updateSQLServerForGetDoc(ByVal server As String, _
									   ByVal userId As String, _
									   ByVal password As String, _
									   ByVal databaseName As String, _
									   ByVal logDirectory As String) As Boolean

		' Stays True when arrDOCSQLData is empty, so an empty analysis reports success with no
		' deletes or inserts.
		Dim retFlg As Boolean = True
		If arrDOCSQLData.Count > 0 Then
			Dim con As SqlConnection = Nothing
			Dim cmd As SqlCommand = Nothing
			Dim trans As SqlTransaction = Nothing
			Dim nowDate As Date = DateTime.Now

			' Creating the log folder is inside this Try as well: an empty logDirectory makes
			' Substring throw, and the method returns False with nothing to roll back.
			Try
				'//ログ
				'//フォルダ存在チェック
				If logDirectory.Substring(logDirectory.Length - 1) = "\" Then
					logDirectory = logDirectory.Substring(0, logDirectory.Length - 1)
				End If
				If Not Directory.Exists(logDirectory) Then
					Directory.CreateDirectory(logDirectory)
				End If

				'// 接続文字列生成
				Dim connectionStr As String = ""
				' Uses SQL Server authentication with the given user and password.
				connectionStr = connectionStr & "Data Source=" & server & ";"
				connectionStr = connectionStr & "User ID=" & userId & ";"
				connectionStr = connectionStr & "Password=" & password & ";"
				connectionStr = connectionStr & "Initial Catalog=" & databaseName

				'// 接続文字列に基づいてコネクション生成
				con = New SqlConnection()
				con.ConnectionString = connectionStr
				con.Open()

				'// トランザクション開始
				trans = con.BeginTransaction()

				'// SQLコマンドオブジェクトの生成
				cmd = con.CreateCommand()
				' All deletes and inserts run in this one transaction, so after a failure the
				' rollback leaves W_DOC_RIDOC as it was before the call.
				cmd.Transaction = trans

				'//1回目だけ
				Dim sqlString As String
				Dim firstFlg As Boolean = True
				' Starts at 1 but is reset to 0 after each flush, so the first batch holds 100
				' entries and later ones 101. Example: 250 entries run as 100, then 101, then the
				' last 49 after the loop. This applies to the delete keys and to the insert rows.
				Dim dataCount As Integer = 1
				' Numbers this call's log files. The delete and insert logs reuse the same stamp
				' and counter and differ only by prefix.
				Dim SQLCount As Integer = 1
				' This closes each DELETE statement: the rows the keys match and every row below them.
				Dim deleteBelow As String = " UNION ALL SELECT A.ノードレベル,A.ノード番号 FROM W_DOC_RIDOC A INNER JOIN T ON A.ノードレベル=T.ノードレベル+1 AND A.親ノード番号=T.ノード番号) DELETE FROM W_DOC_RIDOC WHERE EXISTS (SELECT * FROM T WHERE T.ノードレベル=W_DOC_RIDOC.ノードレベル AND T.ノード番号=W_DOC_RIDOC.ノード番号) "

				'//まず最初に比較データを削除(更新データは一度すべて消して追加するため)
				sqlString = ""
				'//削除キーリストよりSQL文を作成
				For Each key As String In htDeleteData.Keys
					' Reverses the key built in AnalizeFolder: the first five digits are the
					' level, the next five the parent number.
					Dim nodeLevel As Integer = CType(key.Substring(0, 5), Integer)
					Dim parentNodeNo As Integer = CType(key.Substring(5, 5), Integer)

					' The conditions are joined with OR, so every existing child of each
					' collected parent, with all rows below it, is removed and then
					' reinserted. A parent outside those subtrees keeps its rows.
					If firstFlg = True Then
						' Opens a recursive common table expression. Its anchor selects the rows
						' matching the ORed keys, and deleteBelow appends the step that follows
						' each row's children one level down, then the DELETE.
						sqlString = sqlString & " WITH T(ノードレベル,ノード番号) AS (SELECT ノードレベル,ノード番号 FROM W_DOC_RIDOC WHERE " & vbCrLf
						firstFlg = False
					Else
						sqlString = sqlString & " OR "
					End If
					'//削除キーにてWHERE句を追加
					sqlString = sqlString & " ( ノードレベル=" & nodeLevel.ToString & " AND 親ノード番号=" & parentNodeNo.ToString & " ) " & vbCrLf

					dataCount = dataCount + 1

					If dataCount > 100 Then
						dataCount = 0
						sqlString = sqlString & deleteBelow & vbCrLf
						' Each statement is logged before it runs, so a failing batch still leaves
						' its SQL file.
						sqlLogWrite(sqlString, logDirectory & "\" & "deleteSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
						cmd.CommandText = sqlString
						cmd.ExecuteNonQuery()
						SQLCount = SQLCount + 1
						sqlString = ""
						' Resetting firstFlg makes the next key open a new WITH clause.
						firstFlg = True
					End If

				Next
				' Sends the keys left over after the last full batch.
				If sqlString <> "" Then
					sqlString = sqlString & deleteBelow & vbCrLf
					sqlLogWrite(sqlString, logDirectory & "\" & "deleteSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
					cmd.CommandText = sqlString
					cmd.ExecuteNonQuery()
				End If

				'//文書・フォルダ解析データ更新
				sqlString = ""
				'//フィールドクリア
				dataCount = 1
				' Inserts run only after all deletes, so the deletes cannot remove the new rows.
				SQLCount = 1
				firstFlg = True
				'//キャビネット、フォルダの配下のデータ数分繰り返す
				For Each docData As DOCSQLData In arrDOCSQLData

					If firstFlg = True Then
						' Each batch is one INSERT with a multi-row VALUES list. At no more than
						' 101 rows it stays below SQL Server's limit of 1000 rows per VALUES list.
						sqlString = sqlString & " INSERT INTO W_DOC_RIDOC(ノードレベル,ノード番号,親ノード番号,フォルダ区分,文書番号,文章タイトル,RidocID,作成日付,作成時刻,作成PGM,更新日付,更新時刻,更新PGM) VALUES " & vbCrLf
						firstFlg = False
					Else
						sqlString = sqlString & " , " & vbCrLf
					End If

					sqlString = sqlString & " ( " & vbCrLf
					sqlString = sqlString & "   " & docData.nodeLevel.ToString & " , " & vbCrLf
					sqlString = sqlString & "   " & docData.nodeNo.ToString & " , " & vbCrLf
					sqlString = sqlString & "   " & docData.parentNodeNo.ToString & " , " & vbCrLf
					sqlString = sqlString & "   '" & docData.folderFlg & "' , " & vbCrLf
					' Text values go through sqlEscape so embedded single quotes stay inside the
					' literals; numbers are written as plain integers.
					sqlString = sqlString & "   '" & sqlEscape(docData.docNo) & "' , " & vbCrLf
					sqlString = sqlString & "   '" & sqlEscape(docData.docTitle) & "' , " & vbCrLf
					sqlString = sqlString & "   '" & sqlEscape(docData.ridocID) & "' , " & vbCrLf
					' The creation and update stamps are identical and come from the single
					' nowDate: date as yyyyMMdd text and time as HHmmss text.
					sqlString = sqlString & "   '" & nowDate.ToString("yyyyMMdd") & "' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("HHmmss") & "' , " & vbCrLf
					sqlString = sqlString & "   'VBPG' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("yyyyMMdd") & "' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("HHmmss") & "' , " & vbCrLf
					sqlString = sqlString & "   'VBPG'  " & vbCrLf
					sqlString = sqlString & " ) " & vbCrLf

					dataCount = dataCount + 1

					If dataCount > 100 Then
						dataCount = 0
						sqlLogWrite(sqlString, logDirectory & "\" & "insertSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
						cmd.CommandText = sqlString
						cmd.ExecuteNonQuery()
						SQLCount = SQLCount + 1
						sqlString = ""
						firstFlg = True
					End If

				Next
				If sqlString <> "" Then
					sqlLogWrite(sqlString, logDirectory & "\" & "insertSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
					cmd.CommandText = sqlString
					cmd.ExecuteNonQuery()
					SQLCount = SQLCount + 1
					sqlString = ""
				End If

				'// コミット
				trans.Commit()

				retFlg = True

			Catch ex As Exception
				'// ロールバック：エラーの場合
				If Not (trans Is Nothing) Then
					' Undoes every batch this call already executed, deletes included.
					trans.Rollback()
				End If
				' GetDocAndUpdateSQLServer reports this as 5.
				retFlg = False
			Finally
				'// コネクション、オブジェクトの破棄
				If Not (con Is Nothing) Then
					If Not (con.State = ConnectionState.Closed) Then
						con.Close()
					End If
					con.Dispose()
				End If
				If Not (trans Is Nothing) Then
					trans.Dispose()
				End If
			End Try

		End If

		Return retFlg

	End Function
	''' <summary>
	''' Naisのデータを更新
	''' </summary>
	''' <param name="server"></param>
	''' <param name="userId"></param>
	''' <param name="password"></param>
	''' <param name="databaseName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Function updateSQLServerForPDF(ByVal server As String, _
									   ByVal userId As String, _
									   ByVal password As String, _
									   ByVal databaseName As String, _
									   ByVal logDirectory As String, _
									   ByVal sessionID As String) As Boolean

		' Stays True when arrFILESQLData is empty, and then the session's earlier rows are not
		' deleted either.
		Dim retFlg As Boolean = True
		If arrFILESQLData.Count > 0 Then
			Dim con As SqlConnection = Nothing
			Dim cmd As SqlCommand = Nothing
			Dim trans As SqlTransaction = Nothing
			Dim nowDate As Date = DateTime.Now

			Try
				'//ログ
				'//フォルダ存在チェック
				If logDirectory.Substring(logDirectory.Length - 1) = "\" Then
					logDirectory = logDirectory.Substring(0, logDirectory.Length - 1)
				End If
				If Not Directory.Exists(logDirectory) Then
					Directory.CreateDirectory(logDirectory)
				End If

				'// 接続文字列生成
				Dim connectionStr As String = ""
				connectionStr = connectionStr & "Data Source=" & server & ";"
				connectionStr = connectionStr & "User ID=" & userId & ";"
				connectionStr = connectionStr & "Password=" & password & ";"
				connectionStr = connectionStr & "Initial Catalog=" & databaseName

				'// 接続文字列に基づいてコネクション生成
				con = New SqlConnection()
				con.ConnectionString = connectionStr
				con.Open()

				'// トランザクション開始
				trans = con.BeginTransaction()

				'// SQLコマンドオブジェクトの生成
				cmd = con.CreateCommand()
				cmd.Transaction = trans

				'//1回目だけ
				Dim sqlString As String
				Dim firstFlg As Boolean = True
				Dim dataCount As Integer = 1
				Dim SQLCount As Integer = 1

				'//まず最初にセッションID検索
				sqlString = ""
				' Removes every row for this session ID first, so a rerun with the same session
				' replaces its file list rather than adding to it.
				sqlString = sqlString & " DELETE FROM W_DOC_RIDOC_FILE WHERE セッションID = '" & sqlEscape(sessionID) & "' " & vbCrLf
				' Logged with counter 1; the insert logs also start at 1 but use the insertSQL_
				' prefix.
				sqlLogWrite(sqlString, logDirectory & "\" & "deleteSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
				cmd.CommandText = sqlString
				cmd.ExecuteNonQuery()

				'//PDFファイル更新
				sqlString = ""
				'//フィールドクリア
				dataCount = 1
				SQLCount = 1
				firstFlg = True
				' Batches as in updateSQLServerForGetDoc: 100 rows in the first INSERT, then up to
				' 101 per statement.
				For Each fileData As FILESQLData In arrFILESQLData

					If firstFlg = True Then
						sqlString = sqlString & " INSERT INTO W_DOC_RIDOC_FILE(セッションID,RidocID,ファイル番号,ファイル名,ファイルフルパス,作成日付,作成時刻,作成PGM,更新日付,更新時刻,更新PGM) VALUES " & vbCrLf
						firstFlg = False
					Else
						sqlString = sqlString & " , " & vbCrLf
					End If

					sqlString = sqlString & " ( " & vbCrLf
					sqlString = sqlString & "   '" & sqlEscape(sessionID) & "' , " & vbCrLf
					sqlString = sqlString & "   '" & sqlEscape(fileData.ridocID) & "' , " & vbCrLf
					sqlString = sqlString & "   " & fileData.fileNo.ToString & " , " & vbCrLf
					sqlString = sqlString & "   '" & sqlEscape(fileData.fileName) & "' , " & vbCrLf
					sqlString = sqlString & "   '" & sqlEscape(fileData.filePath) & "' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("yyyyMMdd") & "' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("HHmmss") & "' , " & vbCrLf
					sqlString = sqlString & "   'VBPG' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("yyyyMMdd") & "' , " & vbCrLf
					sqlString = sqlString & "   '" & nowDate.ToString("HHmmss") & "' , " & vbCrLf
					sqlString = sqlString & "   'VBPG'  " & vbCrLf
					sqlString = sqlString & " ) " & vbCrLf

					dataCount = dataCount + 1

					If dataCount > 100 Then
						dataCount = 0
						sqlLogWrite(sqlString, logDirectory & "\" & "insertSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
						cmd.CommandText = sqlString
						cmd.ExecuteNonQuery()
						SQLCount = SQLCount + 1
						sqlString = ""
						firstFlg = True
					End If

				Next
				If sqlString <> "" Then
					sqlLogWrite(sqlString, logDirectory & "\" & "insertSQL_" & nowDate.ToString("yyyyMMddHHmmss") & "_" & SQLCount.ToString & ".SQL")
					cmd.CommandText = sqlString
					cmd.ExecuteNonQuery()
					SQLCount = SQLCount + 1
					sqlString = ""
				End If

				'// コミット
				trans.Commit()

				retFlg = True

			Catch ex As Exception
				'// ロールバック：エラーの場合
				If Not (trans Is Nothing) Then
					' Rolling back also restores the session rows deleted above.
					trans.Rollback()
				End If
				retFlg = False
			Finally
				'// コネクション、オブジェクトの破棄
				If Not (con Is Nothing) Then
					If Not (con.State = ConnectionState.Closed) Then
						con.Close()
					End If
					con.Dispose()
				End If
				If Not (trans Is Nothing) Then
					trans.Dispose()
				End If
			End Try

		End If

		Return retFlg

	End Function

	''' <summary>
	''' 指定されたノードレベルの最大ノード番号を取得する
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Function getMaxNodeNo(ByVal server As String, _
									   ByVal userId As String, _
									   ByVal password As String, _
									   ByVal databaseName As String, _
									   ByVal logDirectory As String) As Boolean

		' Only reads, so no transaction is opened.
		Dim retFlg As Boolean = True

		Dim con As SqlConnection = Nothing
		Dim cmd As SqlCommand = Nothing
		Dim reader As SqlDataReader = Nothing
		Dim nowDate As Date = DateTime.Now

		Try
			'//ログ
			'//フォルダ存在チェック
			If logDirectory.Substring(logDirectory.Length - 1) = "\" Then
				logDirectory = logDirectory.Substring(0, logDirectory.Length - 1)
			End If
			If Not Directory.Exists(logDirectory) Then
				Directory.CreateDirectory(logDirectory)
			End If

			'// 接続文字列生成
			Dim connectionStr As String = ""
			connectionStr = connectionStr & "Data Source=" & server & ";"
			connectionStr = connectionStr & "User ID=" & userId & ";"
			connectionStr = connectionStr & "Password=" & password & ";"
			connectionStr = connectionStr & "Initial Catalog=" & databaseName

			'// 接続文字列に基づいてコネクション生成
			con = New SqlConnection()
			con.ConnectionString = connectionStr
			con.Open()

			'// SQLコマンドオブジェクトの生成
			cmd = con.CreateCommand()

			Dim sqlString As String
			sqlString = ""
			' Returns, for each level, the highest node number anywhere in the table, not only
			' under the target folder. Example: if level 3 tops out at 12, the first new level-3
			' node in AnalizeFolder gets 13.
			sqlString = sqlString & " SELECT A.ノードレベル as ノードレベル,Max(A.ノード番号) as MAXノード番号 FROM W_DOC_RIDOC A GROUP BY A.ノードレベル "
			sqlLogWrite(sqlString, logDirectory & "\" & "selectSQL_" & nowDate.ToString("yyyyMMddHHmmss") & ".SQL")

			cmd.CommandText = sqlString
			reader = cmd.ExecuteReader()

			' GROUP BY yields each level once, and the caller cleared htNodeNo beforehand, so Add
			' never meets a duplicate key. A level absent from the table starts at 1.
			While reader.Read()
				' 1行読み込みます
				htNodeNo.Add(CType(reader("ノードレベル"), Integer), CType(reader("MAXノード番号"), Integer))
			End While

			retFlg = True

		Catch ex As Exception
			' Any failure, an empty logDirectory included, returns False, which the caller reports
			' as 4.
			retFlg = False
		Finally
			' The reader is closed before its command and connection are released.
			If Not (reader Is Nothing) Then
				reader.Close()
			End If
			If Not (cmd Is Nothing) Then
				cmd.Dispose()
			End If
			If Not (con Is Nothing) Then
				If Not (con.State = ConnectionState.Closed) Then
					con.Close()
				End If
				con.Dispose()
			End If
		End Try

		Return retFlg

	End Function

	''' <summary>
	''' SQL文字列リテラル用に単一引用符をエスケープする
	''' </summary>
	''' <param name="value"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Shared Function sqlEscape(ByVal value As String) As String
		' Nothing becomes an empty literal. Example: A'B becomes A''B, which SQL Server reads back
		' as A'B.
		If value Is Nothing Then
			Return ""
		End If
		Return value.Replace("'", "''")
	End Function

	''' <summary>
	''' SQL文のログを出力する処理
	''' </summary>
	''' <param name="writeSQL"></param>
	''' <param name="filePath"></param>
	''' <remarks></remarks>
	Protected Sub sqlLogWrite(ByVal writeSQL As String, ByVal filePath As String)
		' Overwrites any existing file at filePath and encodes it in Shift_JIS. Exceptions reach
		' the caller's Try, so a failed log write stops the database update.
		Dim sw As New StreamWriter(filePath, False, System.Text.Encoding.GetEncoding("shift_jis"))
		sw.Write(writeSQL)
		sw.Close()
		sw.Dispose()
	End Sub

	''' <summary>
	''' Ridocから切断
	''' </summary>
	''' <remarks></remarks>
	Protected Sub DisConnect()

		' Clearing the handle makes the next entry-point call log in again through Connect. Errors
		' from Disconnect are swallowed.
		Try
			'// ノードの破棄
			If Not m_ridocCabinet Is Nothing Then
				m_ridocCabinet = Nothing
				'// ワークスペースを開放する
				m_ridocSystem.Disconnect()
			End If
		Catch ex As Exception
		End Try

	End Sub


End Class
