''' <summary>
''' The jobs that need no database server, each through FrmMain as the program shows it.
''' </summary>
Public Class FrmMainTests

    Friend Shared Function Control(Of T As Control)(ByVal f As FrmMain, ByVal name As String) As T
        ' Searches child controls recursively and takes the first match, so a missing name throws
        ' IndexOutOfRangeException and a wrong type throws InvalidCastException.
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub Start_ShowsVer6CheckedVersionAndEmptyGrid()
        Using f As New FrmMain
            f.Show()
            Assert.True(Control(Of RadioButton)(f, "RadioVer6").Checked)
            Assert.Matches("^Ver\.\d+(\.\d+)+", Control(Of StatusStrip)(f, "StatusStrip1").Items("VersionLbl").Text)
            Assert.Equal(0, Control(Of DataGridView)(f, "DGKekka").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Close_ClosesTheWindow()
        Dim f As New FrmMain
        f.Show()
        Control(Of Button)(f, "CmdClose").PerformClick()
        ' A form that was shown modelessly is disposed when it closes, which is what IsDisposed
        ' checks.
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub Ver5Access_CancelAtBackupQuestion_StopsWithoutResult()
        ' Every message box is answered with Cancel, and the test expects exactly one box, the
        ' backup question, and no result rows afterwards.
        Using f As New FrmMain, answerer As New MsgBoxAnswerer(Function(m) DialogResult.Cancel)
            f.Show()
            Control(Of RadioButton)(f, "RadioVer5").Checked = True
            Control(Of Button)(f, "CmdStart").PerformClick()
            Assert.Equal(1, answerer.Shown.Count)
            Assert.StartsWith("質問:処理前にバックアップを実行してください。", answerer.Shown(0))
            Assert.Equal(0, Control(Of DataGridView)(f, "DGKekka").Rows.Count)
        End Using
    End Sub

    <Fact>
    <Trait("Server", "None")>
    Public Sub Ver6_NoServer_StopsAtBackupWithMessage()
        Using f As New FrmMain, answerer As New MsgBoxAnswerer(Function(m) DialogResult.OK)
            f.Show()
            ' The radio buttons are left alone, so Ver6 is used and the first step is backing up
            ' Sp_dbv60sql, which fails with no server and stops the run with one error box.
            Control(Of Button)(f, "CmdStart").PerformClick()
            Assert.Equal(1, answerer.Shown.Count)
            Assert.StartsWith("エラー:Sp_dbv60sqlのバックアップに失敗しました。", answerer.Shown(0))
            Assert.Equal(0, Control(Of DataGridView)(f, "DGKekka").Rows.Count)
        End Using
    End Sub

End Class
