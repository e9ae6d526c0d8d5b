''' <summary>
''' RidocからNaisへデータを移行するアプリ
''' </summary>
''' <remarks></remarks>
Module RidocDataToTallatro

'''	<summary>
'''	データを取得する
'''	</summary>
''' <returns>
''' 処理結果(998=引数の数が不正)
''' </returns>
'''	<remarks>
    '''	データを取得する
    '''	</remarks>
    Public Function Main(ByVal args() As String) As Integer

        ' Returned as the process exit code: the entry point's result, 998 for a wrong argument
        ' count, or 0 when taskId is neither "0" nor "1".
        Dim ret As Integer = 0

        ' All 15 positional arguments must be present, even those the chosen task ignores.
        If args.Length = 15 Then

            Dim ridocAccess As New AccessToRidoc

            '//パラメータ取得
            Dim taskId As String = args(0).Trim                 '処理ID 0=データ取得 "1"=PDFファイル取得
            Dim serverUrl As String = args(1).Trim              '彩御蔵サーバURL
            Dim userName As String = args(2).Trim               '彩御蔵ユーザー名
            Dim passWord As String = args(3).Trim               '彩御蔵パスワード
            Dim domainName As String = args(4).Trim             '彩御蔵ドメイン
            Dim saveDirectory As String = args(5).Trim          'PDFファイル出力先ディレクトリpath
            Dim sqlServer As String = args(6).Trim              'SQLServerのサーバ名
            Dim sqlUser As String = args(7).Trim                'SQLServerのログインユーザ
            Dim sqlPassword As String = args(8).Trim            'SQLServerのログインパスワード
            Dim sqlDatabaseName As String = args(9).Trim        'データベース名
            ' A folder ID for task "0", where a blank value means the whole cabinet; a document ID
            ' for task "1".
            Dim ridocID As String = args(10).Trim               'Ridoc上のオブジェクトID
            ' Arguments 11 and 12 must be integer text. CType throws on anything else, before any
            ' connection is made, and Main does not catch it.
            Dim nodeLevel As Integer = CType(args(11).Trim, Integer)   'フォルダの場合の取得対象のノードレベル※重要
            Dim nodeNo As Integer = CType(args(12).Trim, Integer)      '取得対象のフォルダのノード番号※重要
            Dim logDirectory As String = args(13).Trim          'SQL文のログディレクトリPath
            Dim sessionID As String = args(14).Trim             '実行時のセッションID


            Select Case taskId
                Case "0"
                    ret = ridocAccess.GetDocAndUpdateSQLServer(serverUrl, _
                                            userName, passWord, domainName, saveDirectory, _
                                            sqlServer, sqlUser, sqlPassword, sqlDatabaseName, _
                                            ridocID, nodeLevel, nodeNo, logDirectory)
                Case "1"
                    ret = ridocAccess.GetPDFFile(serverUrl, _
                                            userName, passWord, domainName, saveDirectory, _
                                            sqlServer, sqlUser, sqlPassword, sqlDatabaseName, _
                                            ridocID, logDirectory, sessionID)
            End Select

            ' Runs after either task, and also for an unknown taskId, logging out only if a login
            ' happened.
            ridocAccess.Dispose()
            ridocAccess = Nothing

Else
            ret = 998
        End If

        Return ret

    End Function

End Module
