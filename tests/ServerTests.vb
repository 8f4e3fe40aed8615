Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' The jobs that go through the SQL Server stand-in (started by tests/run in the current folder, with
''' the sample databases), each started by 図書不整合データ削除開始 on FrmMain.
''' </summary>
Public Class ServerTests

    ''' <summary>
    ''' Prepended to each test's seed SQL so both tables start empty; the detail table holds only
    ''' IDs, so a Ｔ＿図書 row whose ID has no detail row is what the tests treat as an orphan.
    ''' </summary>
    Private Const NewTosyoTables As String = "DROP TABLE IF EXISTS [Ｔ＿図書]; DROP TABLE IF EXISTS [Ｔ＿図書詳細]; " &
        "CREATE TABLE [Ｔ＿図書] (ID INTEGER, 登録番号 TEXT); CREATE TABLE [Ｔ＿図書詳細] (ID INTEGER); "

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test and leaves
    ''' C:\Backup holding only that test's files, which the Single() on its file list relies on.
    ''' </summary>
    Public Sub New()
        ' Runs in the same second would share one backup file name.
        If Directory.Exists("C:\Backup") Then Directory.Delete("C:\Backup", True)
        SqlConnection.ClearAllPools()
    End Sub

    Private Shared Function Query(ByVal db As String, ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Using cn As New SqlConnection(New ClsDB().GetServerConnection(db) & "Pooling=false;"), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            cn.Open()
            ' Seed batches return no rows and yield an empty table that callers ignore.
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Joins the table's IDs in ascending order with commas, e.g. rows 3 and 1 give "1,3"; the
    ''' expected strings assume a NULL ID adds nothing.
    ''' </summary>
    Private Shared Function Ids(ByVal db As String, ByVal table As String) As String
        Return Query(db, "SELECT group_concat(ID) FROM (SELECT ID FROM [" & table & "] ORDER BY ID)").Rows(0)(0).ToString()
    End Function

    ''' <summary>
    ''' Drives the form as a user would and expects exactly one result row; the message boxes raised
    ''' during the click run their own message loop, in which the answerer's timer fires and answers
    ''' them.
    ''' </summary>
    Private Shared Function Run(ByVal version As String, ByVal answer As Func(Of String, DialogResult), ByRef gridRow As String) As List(Of String)
        Using f As New FrmMain, answerer As New MsgBoxAnswerer(answer)
            f.Show()
            FrmMainTests.Control(Of RadioButton)(f, version).Checked = True
            FrmMainTests.Control(Of Button)(f, "CmdStart").PerformClick()
            Dim rows As DataGridViewRowCollection = FrmMainTests.Control(Of DataGridView)(f, "DGKekka").Rows
            Assert.Equal(1, rows.Count)
            ' Cells joined with "|", e.g. "Ｔ＿図書|2|2|成功": table, two counts, status.
            gridRow = String.Join("|", rows(0).Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value))
            ' Disposing the answerer only disposes its timer, so the returned list stays readable.
            Return answerer.Shown
        End Using
    End Function

    <Fact>
    Public Sub Ver6_BacksUpBothIntoOneFileAndDeletesExactlyTheOrphans()
        ' Kept row 3 shares its 登録番号 with orphan 2.
        Query("Sp_dbv60sql", NewTosyoTables & "INSERT INTO [Ｔ＿図書] VALUES (1, 'A1'), (2, 'A2'), (3, 'A2'), (4, 'A4'); INSERT INTO [Ｔ＿図書詳細] VALUES (1), (3)")
        Dim row As String = Nothing
        Dim shown = Run("RadioVer6", Function(m) DialogResult.OK, row)

        Assert.Equal({"図書不整合データ削除:正常に処理が終了しました。"}, shown)
        Assert.Equal("Ｔ＿図書|2|2|成功", row)
        Assert.Equal("1,3", Ids("Sp_dbv60sql", "Ｔ＿図書"))
        Dim bak As String = Directory.GetFiles("C:\Backup").Single()
        ' One row per backup set in the file, in the order written: the library database first,
        ' then 未返却図書60sql.
        Assert.Equal({"Sp_dbv60sql", "未返却図書60sql"},
                     Query("Sp_dbv60sql", "RESTORE HEADERONLY FROM DISK = @p0", bak).Rows.Cast(Of DataRow).Select(Function(r) r("DatabaseName")))
    End Sub

    <Fact>
    Public Sub Ver6_NoOrphans_SucceedsWithoutDeleting()
        ' Nothing is orphaned, so both counts are zero and the job still reports success.
        Query("Sp_dbv60sql", NewTosyoTables & "INSERT INTO [Ｔ＿図書] VALUES (1, 'A1'); INSERT INTO [Ｔ＿図書詳細] VALUES (1)")
        Dim row As String = Nothing
        Run("RadioVer6", Function(m) DialogResult.OK, row)

        Assert.Equal("Ｔ＿図書|0|0|成功", row)
        Assert.Equal("1", Ids("Sp_dbv60sql", "Ｔ＿図書"))
    End Sub

    <Fact>
    Public Sub Ver5Sql_DeletedCountDiffers_FailsAndRestoreBringsBothDatabasesBack()
        ' The orphan without an ID is counted but not deleted.
        Query("Sp_dbv50sql", NewTosyoTables & "INSERT INTO [Ｔ＿図書] VALUES (1, 'B1'), (2, 'B2'), (3, 'B3'), (NULL, 'B4'); INSERT INTO [Ｔ＿図書詳細] VALUES (1), (2)")
        Query("未返却図書sql", "DELETE FROM [Ｔ＿未返却図書]; INSERT INTO [Ｔ＿未返却図書] VALUES (1, 'B1')")
        Dim row As String = Nothing
        Dim shown = Run("RadioVer5SQL", Function(m)
                                            ' Changed after the backup, so only the restore brings the row back.
                                            If m.StartsWith("確認:図書不整合データ削除に失敗した処理があります。") Then Query("未返却図書sql", "DELETE FROM [Ｔ＿未返却図書]")
                                            Return DialogResult.OK
                                        End Function, row)

        Assert.Equal("Ｔ＿図書|2|1|失敗", row)
        Assert.Equal("復元:データ復元が完了しました。エラーログを確認し問題解決後に再度実行してください。", shown.Last())
        Assert.Equal("1,2,3", Ids("Sp_dbv50sql", "Ｔ＿図書"))
        ' The row removed in the callback is back, so the second database was restored too.
        Assert.Equal("1", Ids("未返却図書sql", "Ｔ＿未返却図書"))
    End Sub

    <Fact>
    Public Sub Ver5Sql_MissingBackupFile_RestoresNothing()
        ' Orphans are 2 and NULL; only 2 is deleted.
        Query("Sp_dbv50sql", NewTosyoTables & "INSERT INTO [Ｔ＿図書] VALUES (1, 'B1'), (2, 'B2'), (NULL, 'B3'); INSERT INTO [Ｔ＿図書詳細] VALUES (1)")
        Dim row As String = Nothing
        Dim shown = Run("RadioVer5SQL", Function(m)
                                            ' Removing the folder at the confirmation leaves the
                                            ' restore without a file.
                                            If m.StartsWith("確認:") Then Directory.Delete("C:\Backup", True)
                                            Return DialogResult.OK
                                        End Function, row)

        Assert.Equal("Ｔ＿図書|2|1|失敗", row)
        Assert.StartsWith("メッセージテーブル更新処理エラー:バックアップファイルが見つかりません。", shown.Last())
        ' ID 2 stays deleted because nothing was restored.
        Assert.Equal("1", Ids("Sp_dbv50sql", "Ｔ＿図書"))
    End Sub

    <Fact>
    Public Sub Restore_WrongBackup_RestoresNothingAndReportsFailure()
        Query("Sp_dbv50sql", NewTosyoTables & "INSERT INTO [Ｔ＿図書] VALUES (1, 'B1'), (2, 'B2')")
        Dim backup As New ClsDBBackUp
        ' v60.Bak holds the version-6 databases, whose names differ from the restore targets.
        Assert.True(backup.DB_BKUP("Sp_dbv60sql", "v60.Bak") AndAlso backup.DB_BKUP("未返却図書60sql", "v60.Bak"))
        ' Set 1, which the library database is restored from, holds the unreturned-books database.
        Assert.True(backup.DB_BKUP("未返却図書sql", "reversed.Bak") AndAlso backup.DB_BKUP("Sp_dbv50sql", "reversed.Bak"))
        ' Deleted after the backups, so ID 2 returns only if a restore succeeds.
        Query("Sp_dbv50sql", "DELETE FROM [Ｔ＿図書] WHERE ID = 2")
        Using f As New FrmMain, answerer As New MsgBoxAnswerer(Function(m) DialogResult.OK)
            f.Show()
            Dim rs As New ClsRestore With {.ParentForm = f}

            ' The name check rejects the file before restoring and shows its message with an empty
            ' caption.
            Assert.False(rs.Restore(Path.Combine("C:\Backup", "v60.Bak"), "Sp_dbv50sql", "未返却図書sql"))
            Assert.Equal({":復元元と復元先のデータベースが異なります。正しいbakファイルを選択してください。"}, answerer.Shown)
            rs = New ClsRestore With {.ParentForm = f}
            ' The names match but in swapped order, so the server's restore fails on the logical
            ' file name.
            Assert.False(rs.Restore(Path.Combine("C:\Backup", "reversed.Bak"), "Sp_dbv50sql", "未返却図書sql"))
            Assert.StartsWith("エラー:System.Data.SqlClient.SqlError: Logical file '未返却図書sql' has no MOVE target.", answerer.Shown.Last())
        End Using
        ' ID 2 is still gone, so neither attempt changed the database.
        Assert.Equal("1", Ids("Sp_dbv50sql", "Ｔ＿図書"))
    End Sub

    <Fact>
    Public Sub MissingTable_FailsCancelNamesBackupAndLogOpensInNotepad()
        ' Without the table the job errors and reports zero counts.
        Query("Sp_dbv50sql", "DROP TABLE IF EXISTS [Ｔ＿図書]")
        ' A Notepad that keeps the file it is given.
        Dim bin As String = Directory.CreateDirectory(Path.GetFullPath("notepad-bin")).FullName
        ' Copies to .tmp and then renames, so the poll below never reads a half-written file.
        File.WriteAllText(Path.Combine(bin, "notepad.exe"), "#!/bin/sh" & vbLf & "cp ""$1"" ""$0.tmp"" && mv ""$0.tmp"" ""$0.seen""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "notepad.exe")).WaitForExit()
        ' Clears a result left by an earlier run.
        File.Delete(Path.Combine(bin, "notepad.exe.seen"))
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        ' Put first so the search finds this script before any other notepad; ':' is the Unix PATH
        ' separator.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            Dim row As String = Nothing
            ' Cancel only on the failure confirmation; every other box gets OK.
            Dim shown = Run("RadioVer5SQL", Function(m) If(m.StartsWith("確認:図書不整合データ削除に失敗"), DialogResult.Cancel, DialogResult.OK), row)

            Assert.Equal("Ｔ＿図書|0|0|失敗", row)
            Assert.StartsWith("図書不整合データ削除処理エラー:", shown(0))
            Assert.Contains("バックアップ保存先:C:\Backup" & vbCrLf & "バックアップファイル名:図書不整合データ削除処理前_SchoolProBkup_", shown(3))
            Assert.StartsWith("質問:処理に失敗しました。エラーログがあります。", shown(4))
            ' Polls up to 100 × 100 ms, as the editor runs as a separate process.
            For i As Integer = 1 To 100
                If File.Exists(Path.Combine(bin, "notepad.exe.seen")) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Contains("図書不整合データ削除処理中にエラーが発生しました。", File.ReadAllText(Path.Combine(bin, "notepad.exe.seen")))
        Finally
            ' PATH is process-wide, so it is restored even when an assertion fails.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

End Class
