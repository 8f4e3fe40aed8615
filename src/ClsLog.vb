Imports System.IO

''' <summary>
''' プログラムと同じフォルダのトレースログにエラーを追記する
''' </summary>
Public Class ClsLog

    Private Const LogFileName As String = "TraceLog.txt"

    '------------------------------------------
    '　メソッド：WriteTraceLog()
    '　機能　：日時、メッセージ、例外を追記し、ログファイルのフルパスを返す
    '------------------------------------------
    Public Shared Function WriteTraceLog(ByVal strMessage As String, ByVal ex As Exception) As String
        Dim strLogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, LogFileName)

        ' Each entry is a timestamped message line followed by ex.ToString, with its type, message
        ' and stack trace; the file is created if it is missing, and ex must not be Nothing.
        File.AppendAllText(strLogPath, DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & strMessage & vbCrLf & _
                           ex.ToString & vbCrLf)

        ' A failure to write is not caught here, so it escapes from the callers' Catch blocks.
        Return strLogPath
    End Function

End Class
