' Restores two SQL Server databases in turn from one user-chosen .bak file and shows restore
' progress in a dialog. Restore picks the instance from the database names, and server() opens the
' shared connection and records the server's name. Each database then goes through the same chain:
' read the target's current logical and physical file names, list the backup sets in the file,
' confirm the target name is among them, end the target's sessions, and run RESTORE with REPLACE.
' The connection, command, reader, file names and backup-set list are fields shared by these
' steps, so the steps must run in this order. During the restore command, progress and server
' errors come back as InfoMessage events.
Imports System.Data.SqlClient

Public Class ClsRestore

    '------------------------------------------------------------
    '   プロパティ定義
    '------------------------------------------------------------
    Private ServerName As String = ""
    Private InstanceName As String = "SCHOOLPRO"  'データベースインスタンス
    ''' <summary>
    ''' Holds the database name of each backup set in the .bak file, in file order. bakFileChk fills
    ''' it, and RestoreChk and CmdRestore read it. GetLogicalAndPhysicalName also clears it, so it
    ''' must be filled after that call.
    ''' </summary>
    Private bakDBList As New ArrayList
    ''' <summary>
    ''' Number of backup sets found in the file; CmdRestore uses it to choose the FILE number of the
    ''' set to restore.
    ''' </summary>
    Private DBCnt As Int32 = 0

    ''' <summary>
    ''' Logical and physical names of the target database's data file and log file, as the server
    ''' currently has them; the MOVE clauses in CmdRestore put the restored files back at these same
    ''' paths.
    ''' </summary>
    Private strLogicalDataName As String = String.Empty
    Private strLogicalLogName As String = String.Empty

    Private strPhysicalDataName As String = String.Empty
    Private strPhysicalLogName As String = String.Empty

    Private objDB As New ClsDB

    ''' <summary>
    ''' Progress dialog for the running restore; each CmdRestore call creates a new one, and the
    ''' InfoMessage handler updates it.
    ''' </summary>
    Private prg As ProgressBarControl

    '親フォーム名の定義
    Public Property ParentForm As FrmMain

    '復元対象bakファイル情報
    Private Property strBackUpFile As String


    'SQL：  　　コネクション、コマンド、データーリードの宣言
    Private SqlCn As SqlConnection
    ''' <summary>
    ''' Shared by every query step. DBReadClose disposes the reader and command but leaves SqlCn
    ''' open, so the next step reuses it; only DBClose ends the connection.
    ''' </summary>
    Private SqlCmd As SqlCommand
    Private sqlDR As SqlDataReader = Nothing


    ''' <summary>
    ''' [メソッド"Restore"]
    ''' [内容]  呼び出し元にTureかFalseを返す
    ''' [機能]  DBの復元とテーブルの削除
    ''' </summary>
    ''' <param name="_strBackUpFile"></param>
    ''' <param name="DBName"></param>
    ''' <param name="MihenkyakuDBName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Restore(ByVal _strBackUpFile As String, ByVal DBName As String, ByVal MihenkyakuDBName As String) As Boolean
        ' Returns False as soon as any step fails. The second database is restored only after the
        ' first succeeds, so if the second fails, the first has already been restored.
        Restore = True
        strBackUpFile = _strBackUpFile
        '砂時計のマウスポインターに変更する
        Cursor.Current = Cursors.WaitCursor

        ' Either known name selects the SCHOOLPRO instance, and the comparison ignores case, so
        ' "sp_DBV60SQL" also matches; any other pair of names falls to SQLEXPRESS.
        If String.Compare(DBName, "Sp_dbv60sql", True) = 0 Or String.Compare(MihenkyakuDBName, "未返却図書60sql", True) = 0 Then
            InstanceName = "(local)\SCHOOLPRO"
        Else
            InstanceName = "(local)\SQLEXPRESS"
        End If

        ' server() opens SqlCn against the chosen instance and stores the server's own name in
        ' ServerName, which later connections use as their data source.
        If server(InstanceName, DBName) = False Then
            DBClose()
            Restore = False
            Exit Function
        End If


        If dbv60_Restore(DBName) = False Then
            'マウスポインターを元の形に戻す
            Cursor.Current = Cursors.Arrow
            DBClose()
            Restore = False
            Exit Function
        End If

        ' Runs only after the first restore, whose CmdRestore closes SqlCn, so this pass opens a
        ' fresh connection through DBCon using ServerName.
        If Mihenkyaku_Restore(MihenkyakuDBName) = False Then
            'マウスポインターを元の形に戻す
            Cursor.Current = Cursors.Arrow
            DBClose()
            Restore = False
            Exit Function
        End If

        'マウスポインターを元の形に戻す
        Cursor.Current = Cursors.Arrow


    End Function


    ''' <summary>
    ''' [メソッド名]dbv60_Restore
    ''' [機能]DB復元処理
    ''' [備考]
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function dbv60_Restore(ByVal DBName As String) As Boolean

        ' Order matters: GetLogicalAndPhysicalName clears bakDBList, so bakFileChk must fill it
        ' afterwards, and only then can RestoreChk and CmdRestore read it.
        dbv60_Restore = True

        Dim bMatch As Boolean
        ' 論理ファイル名、物理ファイル名を返す
        If GetLogicalAndPhysicalName(DBName) = False Then
            dbv60_Restore = False
            Exit Function
        End If


        ' 指定bakファイルからデータベースの名前 を返す
        If bakFileChk(DBName) = False Then
            dbv60_Restore = False
            Exit Function
        End If


        ' 復元処理
        bMatch = RestoreChk(DBName)

        ' A .bak file holding no backup set for DBName is rejected here, before any session is
        ' ended or any data is overwritten.
        If bMatch = False Then
            MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
            dbv60_Restore = False
            Exit Function
        End If

        If CmdRestore(DBName) = False Then
            dbv60_Restore = False
        End If

    End Function


    ''' <summary>
    ''' [メソッド名]Mihenkyaku_Restore
    ''' [機能]DB復元処理
    ''' [備考]
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Mihenkyaku_Restore(ByVal DBName As String) As Boolean

        ' Same chain as dbv60_Restore, applied to the second database name against the same .bak
        ' file.
        Mihenkyaku_Restore = True

        Dim bMatch As Boolean
        ' 論理ファイル名、物理ファイル名を返す
        If GetLogicalAndPhysicalName(DBName) = False Then
            Mihenkyaku_Restore = False
            Exit Function
        End If


        ' 指定bakファイルからデータベースの名前 を返す
        If bakFileChk(DBName) = False Then
            Mihenkyaku_Restore = False
            Exit Function
        End If


        ' 復元処理
        bMatch = RestoreChk(DBName)

        If bMatch = False Then
            MessageBox.Show("復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。")
            Mihenkyaku_Restore = False
            Exit Function
        End If

        If CmdRestore(DBName) = False Then
            Mihenkyaku_Restore = False
        End If

    End Function


    ''' <summary>
    ''' [メソッド名]CmdRestore
    ''' [機能]SQLServerに接続し、選択されたbakファイルで
    '''       データベースの復旧処理を行う
    ''' [備考]
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CmdRestore(ByVal DBName As String) As Boolean

        Dim sSQLText As String
        Dim bLogFlg As Boolean = True
        Try
            'ジャンプするProgressBarをつくる
            prg = New ProgressBarControl

            ' While SqlCn is still open from an earlier step, this does nothing; after a DBClose
            ' it builds a new connection with ServerName as the data source.
            DBCon(ServerName, DBName)

            sSQLText = ""
            ' Brackets inside the name are doubled so it stays one quoted identifier, and quotes
            ' in the path are doubled for the string literal.
            sSQLText = "RESTORE DATABASE [" & Replace(DBName, "]", "]]") & "]"
            ' Resotre 対象のデータベースをバックアップしたファイルへのパス
            sSQLText &= " FROM  DISK = N'" & Replace(strBackUpFile, "'", "''") & " '"

            '格納群ファイル数を求める
            DBCnt = bakDBList.Count

            'bakファイルの中にデータの登録が1つしかない場合
            If DBCnt = 1 Then
                ' A file with one backup set can only use FILE = 1. With two sets, the set is
                ' chosen by name: a file holding both gives FILE = 1 for Sp_dbv60sql and FILE = 2
                ' for 未返却図書60sql, so the sets are expected in that order within the file.
                sSQLText = sSQLText & " WITH  FILE = 1,"
            ElseIf DBCnt = 2 Then
                'sybaseの環境構築データベースか図書データベースの場合
                If String.Compare(DBName, "Sp_dbv60sql", True) = 0 Or String.Compare(DBName, "Sp_dbv50sql", True) = 0 Then
                    sSQLText &= " With  FILE = 1, "
                    'Sqlserverの環境構築データベースか図書データベースの場合
                ElseIf String.Compare(DBName, "未返却図書60sql", True) = 0 Or String.Compare(DBName, "未返却図書sql", True) = 0 Then
                    sSQLText &= " With  FILE = 2, "
                End If
            End If


            ' MOVE keeps the restored files at the target's current paths, and REPLACE lets the
            ' restore overwrite the database that already exists under that name.
            sSQLText = sSQLText & "  MOVE N'" & Replace(strLogicalDataName, "'", "''") & "' TO N'" & Replace(strPhysicalDataName, "'", "''") & "',"
            sSQLText = sSQLText & "  MOVE N'" & Replace(strLogicalLogName, "'", "''") & "' TO N'" & Replace(strPhysicalLogName, "'", "''") & "',"
            ' STATS = 5 makes the server report progress in five-percent steps as informational
            ' messages, which SqlConnect_InfoMassage turns into the bar's value.
            sSQLText &= "  NOUNLOAD, " _
                   & " REPLACE, " _
                   & " STATS = 5"

            ' Sessions on the target database are ended first, because RESTORE needs exclusive use
            ' of the database it overwrites.
            Kill_User(SqlCn, DBName)

            ' With this set, server errors arrive as InfoMessage events instead of exceptions, so
            ' progress keeps flowing. The handler turns it off again when Class > 10.
            SqlCn.FireInfoMessageEventOnUserErrors = True

            AddHandler SqlCn.InfoMessage, AddressOf SqlConnect_InfoMassage

            'プログレスバーを表示
            prg.Show(ParentForm)
            ' Show returns only once the dialog is active, and Run never applies the message when
            ' it builds the form, so the message has to be set here, after Show.
            prg.SetMsg = DBName & "を復元しています"

            SqlCmd = New SqlCommand(sSQLText, SqlCn)
            With SqlCmd
                ' The timeout is 180 seconds. ExecuteNonQuery blocks this thread while the dialog
                ' runs on its own thread and keeps repainting.
                .CommandTimeout = 180
                .ExecuteNonQuery()

            End With
            ' The connection swallows the handler's exception, so its error shows here.
            If Not SqlCn.FireInfoMessageEventOnUserErrors Then bLogFlg = False

        Catch ex As Exception
            MessageBox.Show(DBName & "の復元処理に失敗しました。" & vbCrLf & ex.Message & "ClsRestore:CmdRestore", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(DBName & "の復元処理中にエラーが発生しました。 ClsRestore: CmdRestore", ex)
            bLogFlg = False
            Return bLogFlg
        Finally

            ' Finally runs on every path, including the early Return in Catch, so the connection
            ' is closed and the dialog removed whatever the outcome; the next database's steps
            ' therefore start a new connection.
            DBReadClose()
            DBClose()
            If prg IsNot Nothing Then
                prg.Close()
            End If

        End Try

        Return bLogFlg

    End Function


    ''' <summary>
    ''' [メソッド名]Kill_User
    ''' [機能]SQLServerに接続し、データベースに接続されているセッションを解放する
    ''' [備考]
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Kill_User(ByVal SqlCn As SqlConnection, _
                               ByVal DBName As String) As Boolean

        ' Finds every session whose database is DBName in master..sysprocesses and issues KILL for
        ' each spid, one statement per row; if any query fails, it shows the error and returns
        ' False.
        Dim sColSelectAdapter As New SqlDataAdapter
        Dim sColSelectAdapter1 As New SqlDataAdapter
        Dim sConnFlg As Boolean = True

        Try
            '解放するセッションがあるかどうか探す
            Dim sSQL As String = "Select spid FROM master..sysprocesses, master..sysdatabases WHERE master..sysprocesses.dbid = master..sysdatabases.dbid AND name = @DBName;"
            SqlCmd = New SqlCommand(sSQL, SqlCn)
            With SqlCmd
                .Parameters.AddWithValue("@DBName", If(DBName, String.Empty))
            End With
            'オートコミットモードに切り替えてSQLを発行
            sColSelectAdapter = New SqlDataAdapter
            sColSelectAdapter.SelectCommand = SqlCmd


            'データテーブル作成
            Dim dt As New DataTable
            sColSelectAdapter.Fill(dt)
            sColSelectAdapter.Dispose()

            '解放の対象がある場合、spid列にあるセッションを解放する
            For j As Integer = 0 To dt.Rows.Count - 1

                ' KILL takes no parameter, so the spid from the first column is joined into the
                ' text; Fill is used here only to run the statement.
                Dim sKillSQL As String = "KILL " & dt.Rows(j).Item(0)
                SqlCmd = New SqlCommand(sKillSQL, SqlCn)
                'オートコミットモードに切り替えてSQLを発行
                sColSelectAdapter1 = New SqlDataAdapter
                sColSelectAdapter1.SelectCommand = SqlCmd


                'データテーブル作成
                Dim dtKill As New DataTable
                sColSelectAdapter1.Fill(dtKill)
                sColSelectAdapter1.Dispose()
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:Kill_Use", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("DBセッションを解放中にエラーが発生しました。 ClsRestore:Kill_Use", ex)
            sConnFlg = False
            Return sConnFlg
        Finally
            If sColSelectAdapter IsNot Nothing Then
                sColSelectAdapter.Dispose()
            End If
            If sColSelectAdapter1 IsNot Nothing Then
                sColSelectAdapter1.Dispose()
            End If
            ' Disposes the shared SqlCmd but leaves SqlCn open for the restore that follows.
            DBReadClose()
        End Try

        Return sConnFlg

    End Function


    ''' <summary>
    ''' bakファイルの情報の詳細を確認するメソッド
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function bakFileChk(ByVal _DBName As String) As Boolean

        Dim sSQLText As String = String.Empty
        Dim sBackChk As Boolean = True
        Try

            ' RESTORE HEADERONLY returns one row per backup set in the file, so bakDBList ends
            ' with one DatabaseName per set, in file order; a file holding both databases gives
            ' two entries.
            DBCon(ServerName, _DBName)
            bakDBList.Clear()
            sSQLText = "RESTORE HEADERONLY"
            sSQLText = sSQLText & " FROM DISK = N'" & Replace(Trim(strBackUpFile), "'", "''") & "'"

            SqlCmd = New SqlCommand(sSQLText, SqlCn)
            'Sqlserverの場合
            With SqlCmd
                sqlDR = .ExecuteReader
            End With
            While sqlDR.Read()
                bakDBList.Add(sqlDR("DatabaseName"))
            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:bakFileChk", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog("bakファイルの種類の判定中にエラーが発生しました。 ClsRestore:bakFileChk", ex)
            sBackChk = False
        Finally
            'Dbに対するコネクションををクリアする
            DBReadClose()

        End Try
        Return sBackChk

    End Function

    ''' <summary>
    ''' Reads the target database's file list from sys.master_files. The first row is taken as the
    ''' data file, and each later row overwrites the log names, so with one data file and one log,
    ''' row 1 is data and row 2 is log. The target must already exist on the server, because DB_ID
    ''' returns NULL for an unknown name and then no rows come back.
    ''' </summary>
    Private Function GetLogicalAndPhysicalName(ByVal strDB) As Boolean

        Dim sSQLText As String = String.Empty
        Dim sGetLPChk As Boolean = True
        Try

            DBCon(ServerName, strDB)
            bakDBList.Clear()
            sSQLText = "SELECT name, physical_name FROM sys.master_files"
            sSQLText += " WHERE database_id = DB_ID(@DBName)"

            SqlCmd = New SqlCommand(sSQLText, SqlCn)
            SqlCmd.Parameters.AddWithValue("@DBName", If(strDB, String.Empty))

            Dim intCnt As Int32
            With SqlCmd
                sqlDR = .ExecuteReader
            End With
            intCnt = 0

            While sqlDR.Read()
                intCnt += 1
                If intCnt = 1 Then
                    strLogicalDataName = sqlDR("name")
                    strPhysicalDataName = sqlDR("physical_name")
                Else
                    strLogicalLogName = sqlDR("name")
                    strPhysicalLogName = sqlDR("physical_name")
                End If
            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message & "ClsRestore:GetLogicalAndPhysicalName", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(strDB & "データベース論理ファイル名とデータベース物理ファイル名を取得中にエラーが発生しました。 ClsRestore:GetLogicalAndPhysicalName", ex)
            sGetLPChk = False
        Finally
            'Dbに対するコネクションををクリアする
            DBReadClose()

        End Try
        Return sGetLPChk

    End Function

    ''' <summary>
    ''' [メソッド名]Matchをチェックする
    ''' [機能]DB復元のデータベース名もの復元元にデータベース名をチェックする
    ''' [備考]
    ''' </summary>
    ''' <returns>bool</returns>
    ''' <remarks></remarks>
    Private Function RestoreChk(ByVal DBName As Object) As Boolean
        ' Compares DBName with each backup set's database name, ignoring case; returns True at the
        ' first match, and False when nothing matches or the list is empty.
        Dim sMatchName As String
        RestoreChk = False

        For Each sMatchName In bakDBList

            ' ユーザが指定したDBと復元元にデータベース名が一致するのか
            If String.Compare(DBName, sMatchName, True) = 0 Then
                RestoreChk = True
                Exit Function
            End If

        Next
    End Function


    ''' <summary>
    ''' [メソッド名]SqlConnect_InfoMassage
    ''' [内容]
    ''' [機能]メッセージから必要な情報を取得する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SqlConnect_InfoMassage(ByVal sender As Object, ByVal e As Data.SqlClient.SqlInfoMessageEventArgs) As Boolean

        ' Called for each info message during the restore. Errors with Class above 10 are reported
        ' and rethrown; any other message is checked for a progress percent.
        Dim SqlConnect As SqlConnection = sender

        For Each sqlErr As SqlError In e.Errors

            If sqlErr.Class > 10 Then
                SqlConnect.FireInfoMessageEventOnUserErrors = False
                Dim ex As New ApplicationException(sqlErr.ToString)
                MessageBox.Show(ex.Message & "ClsRestore:SqlConnect_InfoMassage", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ClsLog.WriteTraceLog("復元中に重大なエラーが発生しました。 ClsRestore:SqlConnect_InfoMassage", ex)
                Throw ex
            End If

        Next

        ' Progress lines end with this Japanese phrase, and the number before it is the percent:
        ' "35 パーセント処理されました。" gives i = 2 and a value of 35. A message without the phrase gives i =
        ' -1 and leaves the bar unchanged.
        Dim i As Integer = e.Message.LastIndexOf(" パーセント処理されました。")

        If i < 1 Then
            Return True
        End If
        Dim ivalue As Integer


        Try
            ' If the text before the phrase is not a whole number, CInt throws and the message is
            ' ignored.
            ivalue = CInt(e.Message.Substring(0, i))
        Catch ex As Exception
            Return False
        End Try

        'ProgressBarに値を設定
        If prg IsNot Nothing Then
            prg.ValuePercent = ivalue
        End If

        Return True
    End Function


    '==================================================================================
    '　■　ＤＢ関連　■
    '==================================================================================
    '------------------------------------------------------------
    '　メソッド：DBCon()
    '　機能　：データベース接続
    '------------------------------------------------------------
    Private Sub DBCon(ByVal InstanceName As String, Optional ByVal _DBName As String = "")

        ' Opens SqlCn only when it is Nothing, signing in as sa with a password chosen by whether
        ' the instance name contains SCHOOLPRO. An already open connection is reused unchanged, so
        ' the arguments have no effect then.
        Dim strUserPass As String = ""
        Dim strDBName As String = ""

        'パスワード設定
        If InstanceName.Contains("SCHOOLPRO") Then
            strUserPass = "<SQL_PASSWORD_SCHOOLPRO>"
        Else
            strUserPass = "<SQL_PASSWORD_SQLEXPRESS>"
        End If


        ''  sqlserverイメージを作成
        If SqlCn Is Nothing Then
            Dim w_strCon As String = ""
            w_strCon = "Data Source = " & InstanceName & ";" _
                     & "User ID = sa;" _
                     & "Password = " & strUserPass & ";" _
                     & "Connect Timeout=60;"
            SqlCn = New SqlConnection(w_strCon)
            SqlCn.Open()

        End If

        ' An empty name falls back to Sp_dbv60sql for the closed-connection case below.
        If _DBName = "" Then
            strDBName = "Sp_dbv60sql"
        Else
            strDBName = _DBName
        End If

        ''データベースオープン
        If SqlCn.State = ConnectionState.Closed Then
            SqlCn.ConnectionString = objDB.GetServerConnection(strDBName)
            SqlCn.Open()
        End If

    End Sub
    Private Function server(ByVal strInstanceName As String, ByVal _DBName As String) As Boolean

        Dim sConnFlg As Boolean = True

        Try

            DBCon(strInstanceName, _DBName)
            ' Scans sysservers for SQL Server entries and keeps the name of the last one
            ' containing SCHOOLPRO or SQLEXPRESS; if none match, ServerName keeps its earlier
            ' value.
            SqlCmd = New SqlCommand("Select *  from sysservers  where srvproduct='SQL Server'", SqlCn)

            With SqlCmd
                sqlDR = .ExecuteReader
            End With

            While sqlDR.Read()
                If sqlDR("srvname").ToString.Contains("SCHOOLPRO") Or sqlDR("srvname").ToString.Contains("SQLEXPRESS") Then
                    ServerName = sqlDR("srvname").ToString
                End If
            End While

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            sConnFlg = False
        Finally
            'Dbに対するコネクションををクリアする
            DBReadClose()

        End Try
        Return sConnFlg
    End Function


    '------------------------------------------------------------
    '　メソッド：DBReadClose()
    '　機能　：データベースのデータリーダー、コマンドインスタンスを開放する
    '------------------------------------------------------------
    Private Sub DBReadClose()
        If sqlDR IsNot Nothing Then
            sqlDR.Close()
            sqlDR.Dispose()
        End If
        If SqlCmd IsNot Nothing Then
            SqlCmd.Dispose()
        End If
    End Sub
    '------------------------------------------------------------
    '　メソッド：DBClose()
    '　機能　：データベースのデータリーダー、コマンドインスタンス、コネクションを開放する
    '------------------------------------------------------------
    Private Sub DBClose()

        ' Setting SqlCn to Nothing makes the next DBCon build a new connection from scratch.
        If SqlCn IsNot Nothing Then
            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If
            SqlCn.Dispose()
            SqlCn = Nothing
        End If
    End Sub

End Class
