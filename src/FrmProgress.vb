''' <summary>
''' 復元の進行状況を表示するダイアログ（ProgressBarControlが表示する）
''' </summary>
Public Class FrmProgress

End Class
