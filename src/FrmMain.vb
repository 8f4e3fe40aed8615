' Main window for a run that the form's messages call deleting inconsistent library data. The user
' picks a system version, and the start handler maps it to database names, backs up the SQL
' variants, then runs ClsTosyo.tosyoUpDate and shows the returned ClsKekka. Results pass through
' the shared DataTable: DG_Init defines its columns at load, DG_DataSet appends rows, and
' DG_Display binds it to the grid and styles it. On failure the handler can restore the
' timestamped backup through ClsRestore and offers to open the error log in Notepad.
Imports System.IO


Public Class FrmMain

    '結果格納用クラス
    Private objTosyoKekka As ClsKekka
    Private objTosyo As ClsTosyo

    ''' <summary>
    ''' Assigned only in the SQL branch of CmdStart_Click, so for the .mdb version it keeps its
    ''' earlier value.
    ''' </summary>
    Private strBackUpFileName As String = ""
    ''' <summary>
    ''' Restore looks for the backup at this folder joined with strBackUpFileName.
    ''' </summary>
    Private strBackUpPath As String = "C:\Backup"


    Private tosyoDBName As String = ""
    Private mihenkyakuDBName As String = ""
    Private ErrorLogPath As String = ""
    Private SchoolPROVersion As String = ""


    ''' <summary>
    ''' Its columns are defined once in DG_Init; DG_DataSet adds rows and DG_Display binds it.
    ''' </summary>
    Dim dataList As New DataTable


    Private Sub CmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdClose.Click

        Me.Close()

    End Sub

    Private Sub CmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdStart.Click
        ' Takes the text of the first checked radio button; if none is checked, SchoolPROVersion
        ' keeps the value from the previous click.
        For Each rdbl As RadioButton In GroupBox1.Controls
            If rdbl.Checked Then
                SchoolPROVersion = rdbl.Text
                Exit For
            End If


        Next rdbl


        ' Each known button text maps to a database name and a second database name; the .mdb
        ' version has no second database.
        If SchoolPROVersion = "Ver6" Then
            tosyoDBName = "Sp_dbv60sql"
            mihenkyakuDBName = "未返却図書60sql"
        ElseIf SchoolPROVersion = "Ver5SQL版" Then
            tosyoDBName = "Sp_dbv50sql"
            mihenkyakuDBName = "未返却図書sql"
        ElseIf SchoolPROVersion = "Ver5通常版" Then
            tosyoDBName = "Sp_dbv50.mdb"
            mihenkyakuDBName = ""
        Else
            MessageBox.Show("該当システムが設定されていません", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'Ver5を対象としています
        If tosyoDBName = "Sp_dbv50.mdb" Then
            ' The .mdb version gets no automatic backup, so the user must confirm one was made;
            ' Button2 (Cancel) is the default, so pressing Enter does not start the run.
            Dim res As DialogResult = MessageBox.Show("処理前にバックアップを実行してください。" & ControlChars.CrLf & _
                                 "既にバックアップを行っている場合は「OK]をクリックすると処理を開始します。開始してもよろしいですか？", _
            "質問", MessageBoxButtons.OKCancel, _
            MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If res = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

        Else
            Cursor.Current = Cursors.WaitCursor

            Dim nowtime As DateTime = DateTime.Now
            ' The timestamp is 8 date digits, a hyphen and 6 time digits, so each run gets a
            ' distinct backup name down to the second.
            strBackUpFileName = "図書不整合データ削除処理前_SchoolProBkup_" & nowtime.ToString("yyyyMMdd-HHmmss") & ".Bak"

            'バックアップ処理
            Dim objDBBackup As New ClsDBBackUp

            ' If either backup fails, the handler returns before any update runs and resets the
            ' cursor.
            If Not objDBBackup.DB_BKUP(tosyoDBName, strBackUpFileName) Then
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            If Not objDBBackup.DB_BKUP(mihenkyakuDBName, strBackUpFileName) Then
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If

        Dim strFullPath As String
        ' Built before the update so the restore offer below can find the backup file.
        strFullPath = System.IO.Path.Combine( _
        strBackUpPath, strBackUpFileName)

        ErrorLogPath = ""


        Dim tsACTION As New ClsTosyo
        ' Only tosyoDBName is passed; the run's single result becomes one grid row.
        objTosyoKekka = tsACTION.tosyoUpDate(tosyoDBName)
        DG_DataSet(objTosyoKekka)
        DG_Display()

        ' Success means the result text is exactly "成功"; any other value takes the failure path.
        If objTosyoKekka.strKekka = "成功" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show("正常に処理が終了しました。", "図書不整合データ削除", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Me.Cursor = Cursors.Default
            MessageBox.Show("図書不整合データ削除処理に失敗しました。", "図書不整合データ削除", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' With no automatic backup for the .mdb version, the user is told to restore by hand
            ' and is offered the log.
            If tosyoDBName = "Sp_dbv50.mdb" Then
                MessageBox.Show("処理前にバックアップから一度処理前の情報に戻してください。", "案内", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                LogDisplay()
            Else
                Dim res As DialogResult = MessageBox.Show("図書不整合データ削除に失敗した処理があります。" & ControlChars.CrLf & _
                            "バックアップから復元しますか？", _
                            "確認", MessageBoxButtons.OKCancel, _
                            MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                If res = Windows.Forms.DialogResult.OK Then
                    ' If Restore returns False, no completion message is shown and the cursor is
                    ' left as it is.
                    If Restore(strFullPath, tosyoDBName, mihenkyakuDBName) Then

                        MessageBox.Show("データ復元が完了しました。エラーログを確認し問題解決後に再度実行してください。", "復元", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Me.Cursor = Cursors.Default
                    End If


                ElseIf res = Windows.Forms.DialogResult.Cancel Then
                    Me.Cursor = Cursors.Default
                    MessageBox.Show("キャンセルが選択されました。このままでは再度実行する事ができません。" & ControlChars.CrLf & _
                                        "手動でバックアップデータから復元処理を行ってください。" & ControlChars.CrLf & _
                                        "エラーログを確認し問題解決後に再度実行してください。" & ControlChars.CrLf & _
                                        "バックアップ保存先:" & strBackUpPath & ControlChars.CrLf & _
                                        "バックアップファイル名:" & strBackUpFileName, _
                                        "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                ' The log is offered whether the user chose to restore or not.
                LogDisplay()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Unbinds the grid first so that clearing the table's columns does not affect a bound view.
    ''' </summary>
    Private Sub DG_Init()
        DGKekka.DataSource = Nothing
        DGKekka.Columns.Clear()

        dataList.Columns.Clear()
        dataList.Columns.Add("更新テーブル", Type.GetType("System.String"))
        dataList.Columns.Add("更新対象件数", Type.GetType("System.String"))
        dataList.Columns.Add("更新結果件数", Type.GetType("System.String"))
        dataList.Columns.Add("結果", Type.GetType("System.String"))
    End Sub

    Private Sub DG_DataSet(ByVal objKekka As ClsKekka)

        Dim dr = dataList.NewRow
        dr("更新テーブル") = objKekka.TableName
        ' "#,0" adds thousands separators, so 12345 shows as "12,345" and 0 shows as "0".
        dr("更新対象件数") = String.Format("{0:#,0}", objKekka.TaisyoCnt)
        dr("更新結果件数") = String.Format("{0:#,0}", objKekka.KekkaCnt)
        dr("結果") = objKekka.strKekka
        dataList.Rows.Add(dr)
        ' Only a result of "失敗" records the log path; other non-success texts leave ErrorLogPath
        ' empty.
        If objKekka.strKekka = "失敗" Then
            ErrorLogPath = objKekka.LogExists
        End If


    End Sub

    ''' <summary>
    ''' Unbinds and clears the grid, then appends one row per list entry, as the single-result
    ''' overload does; a later DG_Display call is needed to show the rows.
    ''' </summary>
    Private Sub DG_DataSet(ByVal objKekkaList As ClsKekkaList)


        DGKekka.DataSource = Nothing
        DGKekka.Columns.Clear()

        For Each objKekka As ClsKekka In objKekkaList.GetList

            Dim dr2 = dataList.NewRow
            dr2("更新テーブル") = objKekka.TableName
            dr2("更新対象件数") = String.Format("{0:#,0}", objKekka.TaisyoCnt)
            dr2("更新結果件数") = String.Format("{0:#,0}", objKekka.KekkaCnt)
            dr2("結果") = objKekka.strKekka
            dataList.Rows.Add(dr2)
            If objKekka.strKekka = "失敗" Then
                ErrorLogPath = objKekka.LogExists
            End If
        Next

    End Sub

    Private Sub DG_Style()

        Dim intColumn As Integer = 0
        For Each objCol As DataGridViewColumn In DGKekka.Columns
            ' The first column holds the table name and is made wider (150) than the count and
            ' result columns (100).
            If intColumn = 0 Then
                objCol.Width = 150
            Else
                objCol.Width = 100
            End If
            intColumn = intColumn + 1

        Next

        DGKekka.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' These column names must match those created in DG_Init, or the lookups fail.
        DGKekka.Columns("更新テーブル").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DGKekka.Columns("更新対象件数").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        DGKekka.Columns("更新結果件数").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        DGKekka.Columns("結果").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Freezing the table-name column keeps it visible while scrolling sideways.
        DGKekka.Columns("更新テーブル").Frozen = True
        DGKekka.ReadOnly = True
        DGKekka.AllowUserToAddRows = False

    End Sub


    Private Sub LogDisplay()
        ' An empty log path means there is no log to offer, so the method returns silently.
        If objTosyoKekka.LogExists <> "" Then
            Dim res As DialogResult = MessageBox.Show("処理に失敗しました。エラーログがあります。確認しますか？", "質問", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If res = DialogResult.OK Then

                Dim strFilePath As String = ""

                ' The path is re-checked because the log may have been moved or deleted since the
                ' run recorded it.
                If System.IO.File.Exists(objTosyoKekka.LogExists) Then
                    strFilePath = objTosyoKekka.LogExists
                End If

                If strFilePath = "" Then
                    MessageBox.Show("ログファイルを見つける事ができませんでした。" & ControlChars.CrLf & _
                                 "削除または移動された可能性があります。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                Dim objStartInfo As New System.Diagnostics.ProcessStartInfo()

                objStartInfo.FileName = "notepad.exe"
                ' The log path is passed to Notepad as its argument.
                objStartInfo.Arguments = strFilePath

                System.Diagnostics.Process.Start(objStartInfo)

            End If
        End If


    End Sub

    Private Sub getVersion()
        Dim StrVer As String
        ' Application.ProductVersion comes from the running assembly's version information.
        StrVer = Application.ProductVersion

        Me.VersionLbl.Text = "Ver." & StrVer
    End Sub

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'フォームのコントロールボックスの「最大化」ボタンを使用不可にする
        Me.MaximizeBox = Not Me.MaximizeBox
        '最大化ボタンを無効にするとき、何故か最小化ボタンも無効になる
        'フォームのコントロールボックスの「最小化」ボタンを元に戻す
        Me.MinimizeBox = Not Me.MinimizeBox

        Call getVersion()

        ' Ver6 is preselected, so a click with no other choice uses the Ver6 database names.
        RadioVer6.Checked = True
        DG_Init()

    End Sub


    ''' <summary>
    ''' Returns False without calling ClsRestore when the backup file is missing; otherwise returns
    ''' whatever ClsRestore.Restore reports.
    ''' </summary>
    Private Function Restore(ByVal strBackUpFile As String, ByVal _DBName As String, ByVal _mihenkyakuDBName As String) As Boolean
        Dim resFlg As Boolean = True
        If Not System.IO.File.Exists(strBackUpFile) Then
            MessageBox.Show("バックアップファイルが見つかりません。復元処理を中止します。FrmMain:Restore", "メッセージテーブル更新処理エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Dim rs As New ClsRestore

        ' The restorer receives this form as its parent.
        rs.ParentForm = Me
        resFlg = rs.Restore(strBackUpFile, _DBName, _mihenkyakuDBName)

        Return resFlg

    End Function

    Private Sub DG_Display()

        ' Binding regenerates the columns, so DG_Style must run after this line.
        DGKekka.DataSource = dataList

        DG_Style()


    End Sub


End Class
