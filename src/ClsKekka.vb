''' <summary>
''' 図書不整合データ削除の結果（対象テーブル、対象件数、削除件数、成功／失敗、エラーログのパス）
''' </summary>
Public Class ClsKekka

    ''' <summary>
    ''' Every property defaults to an empty string or zero, never Nothing.
    ''' </summary>
    Public Property TableName As String = ""
    Public Property TaisyoCnt As Int32 = 0
    Public Property KekkaCnt As Int32 = 0
    Public Property strKekka As String = ""
    'エラーログのパス（ログが無い場合は空文字）
    Public Property LogExists As String = ""

End Class
