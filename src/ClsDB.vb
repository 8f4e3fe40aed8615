''' <summary>
''' データベース名からSQL Serverへの接続文字列を作る
''' </summary>
Public Class ClsDB

    '------------------------------------------
    '　メソッド：GetServerConnection()
    '　機能　：v60のデータベースはv60のインスタンス、それ以外はSQLEXPRESSに接続する
    '------------------------------------------
    Public Function GetServerConnection(ByVal DbName As String) As String
        Dim strInstanceName As String
        Dim strUserPass As String

        ' The match ignores case, so "SP_DBV60SQL" also goes to the SCHOOLPRO instance, and every
        ' other name goes to SQLEXPRESS.
        If String.Compare(DbName, "Sp_dbv60sql", True) = 0 Or String.Compare(DbName, "未返却図書60sql", True) = 0 Then
            strInstanceName = "(local)\SCHOOLPRO"
            strUserPass = "<SQL_PASSWORD_SCHOOLPRO>"
        Else
            strInstanceName = "(local)\SQLEXPRESS"
            strUserPass = "<SQL_PASSWORD_SQLEXPRESS>"
        End If

        ' Logs in as sa with SQL authentication, and allows 60 seconds to connect instead of
        ' SqlConnection's 15-second default.
        Return "Data Source = " & strInstanceName & ";" _
             & "Initial Catalog = " & DbName & ";" _
             & "User ID = sa;" _
             & "Password = " & strUserPass & ";" _
             & "Connect Timeout=60;"
    End Function

End Class
