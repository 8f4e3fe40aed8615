Imports System.Reflection

''' <summary>
''' Answers each message box that the code under test shows on the test's thread, and keeps its
''' caption and text as "caption:text".
''' </summary>
Public Class MsgBoxAnswerer
    Implements IDisposable

    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly answer As Func(Of String, DialogResult)
    Private WithEvents tmr As New Timer With {.Interval = 50}

    Public Sub New(ByVal answer As Func(Of String, DialogResult))
        Me.answer = answer
        tmr.Start()
    End Sub

    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
        For Each f As Form In Application.OpenForms
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None Then
                Dim text As String = f.Text & ":" & f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                Shown.Add(text)
                f.DialogResult = answer(text)
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmr.Dispose()
    End Sub

End Class
