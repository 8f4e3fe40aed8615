Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' プログラムと同じフォルダのAccessデータベース（Sp_dbv50.mdb）を開く
''' </summary>
Public Class ClsAccessDB

    Private Const AccessDBName As String = "Sp_dbv50.mdb"

    '------------------------------------------
    '　メソッド：Open()
    '　機能　：開いたコネクションを返す（失敗した場合はNothing）
    '------------------------------------------
    Public Function Open() As OleDbConnection
        Try
            ' The Jet 4.0 OLE DB provider opens the .mdb from the executable's own folder, so the
            ' database file must sit beside the program.
            Dim oConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _
                                             Path.Combine(Application.StartupPath, AccessDBName) & ";")
            oConn.Open()
            Return oConn

        Catch ex As Exception
            MessageBox.Show(AccessDBName & "に接続できませんでした。" & vbCrLf & ex.Message & "ClsAccessDB:Open", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(AccessDBName & "への接続中にエラーが発生しました。 ClsAccessDB:Open", ex)
            ' Callers get Nothing rather than an exception, after the user has seen the error and
            ' it has been logged, so they must check for Nothing before use.
            Return Nothing
        End Try
    End Function

End Class
