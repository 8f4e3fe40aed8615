Imports System.Data.OleDb
Imports System.Data.SqlClient
'インポート

''' <summary>
''' Counts Ｔ＿図書 rows with no Ｔ＿図書詳細 row of the same ID, deletes them, and reports both counts in
''' ClsKekka.
''' </summary>
Public Class ClsTosyo


    'SQL：コネクション、コマンド、データーリードの宣言
    Dim SqlCn As New SqlConnection
    Dim SqlCmd As New SqlCommand
    Dim sqlDR As SqlDataReader = Nothing

    'Access：コネクション、コマンド、データーリードの宣言
    Private oConn As OleDbConnection
    Private oCommand As OleDbCommand
    Private oDataReader As OleDbDataReader

    Private objDB As New ClsDB
    Private objAccessDB As New ClsAccessDB
    '------------------------------------------
    '　メソッド：tosyoUpDate()
    '　機能　：比較結果テーブル　更新処理
    '------------------------------------------
    Public Function tosyoUpDate(ByVal DbName As String) As ClsKekka

        'テーブル一覧取得クエリ
        Dim sSelectSQL As String = ""
        Dim GabageSQL As String = ""

        ' The wait cursor is set before any database work, so the user sees it through both the
        ' count query and the delete.
        Cursor.Current = Cursors.WaitCursor

        ' One result object is built per call and is what every exit path returns: the early
        ' returns, the normal end and the error path.
        Dim objKekka As New ClsKekka
        objKekka.TableName = "Ｔ＿図書"

        ' Only this exact, case-sensitive name selects the Access path. Any other name is treated
        ' as a SQL Server database name.
        If DbName = "Sp_dbv50.mdb" Then
            ' This counts detail-less rows with an anti-join: a left outer join on ID, keeping
            ' only rows where the joined B.ID is null. Access takes bare table names with no
            ' schema.
            sSelectSQL = ""
            sSelectSQL += "SELECT count(*) as CNT "
            sSelectSQL += " FROM Ｔ＿図書 as A "
            sSelectSQL += "left outer join Ｔ＿図書詳細 as B "
            sSelectSQL += " on (A.ID = B.ID) "
            sSelectSQL += " where B.ID is null  "
        Else
            ' For SQL Server, any ] in the name is doubled before bracketing. For example, the
            ' name a]b becomes [a]]b] in the USE statement, so the name cannot close the bracket
            ' early.
            sSelectSQL = ""
            ' USE switches the database inside the same batch, so the shared connection can stay
            ' on another catalog.
            sSelectSQL = sSelectSQL & "USE [" & Replace(DbName, "]", "]]") & "] "
            sSelectSQL &= "SELECT count(*) as CNT "
            sSelectSQL += " FROM [dbo].[Ｔ＿図書] as A "
            sSelectSQL += "left outer join [Ｔ＿図書詳細] as B "
            sSelectSQL += " on (A.ID = B.ID) "
            sSelectSQL += " where B.ID is null  "
        End If

        Try

            If DbName = "Sp_dbv50.mdb" Then
                'Accessデータベース用コネクション生成
                oConn = objAccessDB.Open()
                ' If Access cannot be opened, the result goes back with strKekka unset.
                If oConn Is Nothing Then
                    Return objKekka
                End If

                'Accessの場合
                If oCommand Is Nothing Then
                    ' The command is created only once per instance, and the delete step below
                    ' reuses it.
                    oCommand = New OleDbCommand
                End If
                With oCommand
                    .Connection = oConn
                    .CommandType = CommandType.Text
                    .CommandText = sSelectSQL
                    ' The reader is kept in a field so the error path can close it if a later step
                    ' throws.
                    oDataReader = .ExecuteReader
                End With

                If oDataReader.Read Then
                    objKekka.TaisyoCnt += oDataReader("CNT")
                End If
                oDataReader.Close()
            Else
                ' The connection string is only set while the connection is closed. A connection
                ' still open from an earlier call keeps its old string, and the USE at the start
                ' of the batch picks the catalog.
                If SqlCn.State = ConnectionState.Closed Then
                    SqlCn.ConnectionString = objDB.GetServerConnection(DbName)
                    SqlCn.Open()
                End If

                'Sqlserverの場合
                With SqlCmd
                    .Connection = SqlCn
                    .CommandType = CommandType.Text
                    .CommandText = sSelectSQL
                    sqlDR = .ExecuteReader
                End With

                ' COUNT(*) gives a single row. If no row is read, TaisyoCnt keeps the value it had
                ' on the new object.
                If sqlDR.Read Then
                    objKekka.TaisyoCnt += sqlDR("CNT")
                End If
                'データーリーダークローズ
                sqlDR.Close()

            End If


            '取込対象が０件の場合
            If objKekka.TaisyoCnt = 0 Then
                ' With no orphan rows, the delete is skipped entirely and the call counts as a
                ' success.
                objKekka.strKekka = "成功"
                Return objKekka
            Else
                'Garbaseで対象が１件以上の場合
                '実際に削除処理を行う

                'Tosyoに対象が１件以上の場合
                '図書情報本体の削除  対象図書情報本体の中で図書詳細に紐づくデータが存在しないもの。逆に図書詳細に紐づくデータが存在しないものがあります。
                GabageSQL = ""
                If DbName = "Sp_dbv50.mdb" Then
                    ' Access takes the "delete *" form. The SQL Server branch below uses plain
                    ' DELETE, and both use the same anti-join as the count query as their
                    ' subquery.
                    GabageSQL += " delete * FROM [Ｔ＿図書] "
                    GabageSQL += " where [Ｔ＿図書].ID in  "
                    GabageSQL += " (SELECT A.ID "
                    GabageSQL += "  FROM [Ｔ＿図書] as A "
                    GabageSQL += "  left join [Ｔ＿図書詳細] as B "
                    GabageSQL += "  on (A.ID = B.ID)"
                    GabageSQL += "  where B.ID is null)"
                Else
                    GabageSQL = GabageSQL & "USE [" & Replace(DbName, "]", "]]") & "] "
                    GabageSQL += " delete FROM [dbo].[Ｔ＿図書] "
                    GabageSQL += " where [dbo].[Ｔ＿図書].ID in  "
                    GabageSQL += " (SELECT A.ID "
                    GabageSQL += "  FROM [dbo].[Ｔ＿図書] as A "
                    GabageSQL += "  left outer join [Ｔ＿図書詳細] as B "
                    GabageSQL += "  on (A.ID = B.ID)"
                    GabageSQL += "  where B.ID is null )"
                End If

                ' The Access connection is opened again here before the delete runs on the reused
                ' command.
                If DbName = "Sp_dbv50.mdb" Then
                    'Accessデータベース用コネクション生成
                    oConn = objAccessDB.Open()

                    If oCommand Is Nothing Then
                        oCommand = New OleDbCommand
                    End If

                    With oCommand
                        .Connection = oConn
                        .CommandType = CommandType.Text
                        .CommandText = GabageSQL
                        ' ExecuteNonQuery returns the number of rows the DELETE removed, and that
                        ' number is added to KekkaCnt.
                        objKekka.KekkaCnt += .ExecuteNonQuery()
                    End With
                Else
                    'Sqlserverの場合
                    With SqlCmd
                        .Connection = SqlCn
                        .CommandType = CommandType.Text
                        .CommandText = GabageSQL
                        ' This runs on the same SqlConnection the count query opened, and repeats
                        ' the USE so the delete targets the same database.
                        objKekka.KekkaCnt += .ExecuteNonQuery()
                    End With
                End If

                '対象件数と削除件数が等しければ成功
                If objKekka.TaisyoCnt = objKekka.KekkaCnt Then
                    ' For example, if 3 orphans were counted and 3 rows were deleted, the result
                    ' is 成功. If only 2 were removed because detail rows appeared between the count
                    ' and the delete, the counts differ and the result is 失敗.
                    objKekka.strKekka = "成功"
                Else
                    '対象件数が一致しなければ失敗とみなす
                    objKekka.strKekka = "失敗"
                End If
            End If
        Catch ex As Exception
            ' The method name is added to the end of the exception text so the message box shows
            ' where the error came from.
            MessageBox.Show(ex.Message & "tosyoUpDate", "図書不整合データ削除処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objKekka.strKekka = "失敗"
            ' LogExists keeps whatever WriteTraceLog returns, so the caller can tell whether the
            ' failure was written to the trace log.
            objKekka.LogExists = ClsLog.WriteTraceLog("図書不整合データ削除処理中にエラーが発生しました。", ex)

            ' Cleanup runs only on error. After a success the SQL Server connection stays open,
            ' and the closed-state check reuses it on the next call.
            If sqlDR IsNot Nothing Then
                sqlDR.Close()
            End If
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
            End If

            If SqlCn.State <> ConnectionState.Closed Then
                SqlCn.Close()
            End If
            ' The SqlConnection is disposed after closing, and this happens only on the error
            ' path.
            SqlCn.Dispose()

            If oDataReader IsNot Nothing Then
                oDataReader.Close()
            End If
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            If oConn IsNot Nothing AndAlso oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
        Finally

        End Try

        ' The zero-count case and the failed Access open return earlier. A completed delete or a
        ' caught exception reaches this line.
        Return objKekka

    End Function

End Class
