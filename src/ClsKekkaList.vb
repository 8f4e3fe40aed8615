''' <summary>
''' 結果（ClsKekka）の一覧
''' </summary>
Public Class ClsKekkaList

    Private lstKekka As New List(Of ClsKekka)

    Public Function GetList() As List(Of ClsKekka)
        ' Returns the list itself, so a caller's changes alter this object.
        Return lstKekka
    End Function

End Class
