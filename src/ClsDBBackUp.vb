Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' データベースをバックアップフォルダのbakファイルに追加でバックアップする
''' </summary>
Public Class ClsDBBackUp

    ''' <summary>
    ''' The folder is fixed: FileName is always placed inside it, and the folder is created on first
    ''' use.
    ''' </summary>
    Private strBackUpPath As String = "C:\Backup"
    Private objDB As New ClsDB

    '------------------------------------------
    '　メソッド：DB_BKUP()
    '　機能　：DBNameをFileNameに追加（NOINIT）でバックアップする
    '------------------------------------------
    Public Function DB_BKUP(ByVal DBName As String, ByVal FileName As String) As Boolean
        Dim strFullPath As String = Path.Combine(strBackUpPath, FileName)

        Try
            If Not Directory.Exists(strBackUpPath) Then
                Directory.CreateDirectory(strBackUpPath)
            End If

            ' Initial Catalog is the database being backed up, so that database must already exist
            ' on the chosen instance, or the login fails before BACKUP runs.
            Using SqlCn As New SqlConnection(objDB.GetServerConnection(DBName))
                SqlCn.Open()
                ' NOINIT appends a new backup set instead of overwriting the file, so repeated
                ' backups to one FileName build up sets that can later be chosen by position.
                Using SqlCmd As New SqlCommand("BACKUP DATABASE @DBName TO DISK = @FullPath WITH NOINIT", SqlCn)
                    SqlCmd.Parameters.AddWithValue("@DBName", DBName)
                    SqlCmd.Parameters.AddWithValue("@FullPath", strFullPath)
                    ' Raised from SqlCommand's 30-second default so that a larger backup is not
                    ' cut off.
                    SqlCmd.CommandTimeout = 180
                    SqlCmd.ExecuteNonQuery()
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show(DBName & "のバックアップに失敗しました。" & vbCrLf & ex.Message & "ClsDBBackUp:DB_BKUP", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ClsLog.WriteTraceLog(DBName & "のバックアップ中にエラーが発生しました。 ClsDBBackUp:DB_BKUP", ex)
            ' The user is told and the error is logged; True is returned only after the BACKUP
            ' statement completes.
            Return False
        End Try

        Return True
    End Function

End Class
