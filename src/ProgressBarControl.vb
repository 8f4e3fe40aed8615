' Shows a FrmProgress dialog on a separate background thread, so its bar and message keep updating
' while the calling thread is blocked in long work. Show starts the thread, which builds the form
' and runs ShowDialog. Show then waits for the form's first Activated event before returning, so
' the form and its handle exist for later calls. Property setters store the value and marshal the
' change to the dialog's thread with Invoke. Show may be called once per instance, and the dialog
' refuses to close unless Close is called.
Imports System.Threading

Public Class ProgressBarControl
    Implements IDisposable

    Private m_statusForm As FrmProgress
    Private m_ValuePercent As Int32

    Private _setMsg As String

    ''' <summary>
    ''' Once the form exists, the value must lie within the bar's Minimum to Maximum range (0 to 100
    ''' by default), since ProgressBar rejects values outside it.
    ''' </summary>
    Public Property ValuePercent() As Int32
        Get
            Return m_ValuePercent
        End Get
        Set(ByVal value As Int32)
            m_ValuePercent = value
            If m_statusForm IsNot Nothing Then

                ' Invoke blocks until the dialog's thread has applied the value.
                m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetProgressValuePercent))
            End If
        End Set
    End Property
    Public Property SetMsg() As String
        Get
            Return _setMsg
        End Get
        Set(ByVal value As String)
            _setMsg = value
            If m_statusForm IsNot Nothing Then

                m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetMsgValue))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Signalled by form_Activated, so Show returns only after the dialog is up.
    ''' </summary>
    Private startEvent As ManualResetEvent
    ''' <summary>
    ''' showed makes a second Show throw; closing is set by Close so that form_Closing lets that
    ''' close go through.
    ''' </summary>
    Private showed As Boolean = False
    Private closing As Boolean = False
    Private ownerForm As System.Windows.Forms.Form
    Private thread As Thread

    Private _title As String = "進行状況"
    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _message As String = ""


    ''' <summary>
    ''' タイトル
    ''' 初期化中にセットしてください
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
            If m_statusForm IsNot Nothing Then

                m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetTitle))
            End If
        End Set
    End Property


    ''' <summary>
    ''' 最小値
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Minimum() As Integer
        Get
            Return _minimum
        End Get
        Set(ByVal value As Integer)
            _minimum = value
            If m_statusForm IsNot Nothing Then

                m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetProgressMinimum))
            End If
        End Set
    End Property


    ''' <summary>
    ''' 最大値
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Maximum() As Integer
        Get
            Return _maximum
        End Get
        Set(ByVal value As Integer)
            _maximum = value
            If m_statusForm IsNot Nothing Then

                m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetProgressMaximun))
            End If
        End Set
    End Property



    ''' <summary>
    ''' クローズ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        Try
            If m_statusForm IsNot Nothing Then
                ' Set before closing so form_Closing does not cancel this close; the close runs on
                ' the dialog's thread and ends ShowDialog in Run.
                closing = True
                m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf m_statusForm.Close))
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' ダイアログを表示
    ''' </summary>
    ''' <param name="owner">親ウィンドウオブジェクト</param>
    ''' <remarks></remarks>
    Public Sub Show(ByVal owner As System.Windows.Forms.Form)
        If showed Then
            Throw New Exception("ダイアログは一度表示されています。")
        End If
        showed = True

        startEvent = New ManualResetEvent(False)

        ownerForm = owner
        thread = New Thread(AddressOf Run)
        ' As a background thread, it does not keep the process alive if the dialog is still open
        ' at exit.
        thread.IsBackground = True
        thread.Start()

        ' Blocks until form_Activated signals; after that the event is no longer needed.
        startEvent.WaitOne()
        startEvent.Close()
    End Sub


    ''' <summary>
    ''' ダイアログを表示します。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Show()
        Show(Nothing)
    End Sub


    ''' <summary>
    ''' ダイアログ作成スレッド処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Run()
        Try

            m_statusForm = New FrmProgress
            m_statusForm.Text = _title
            AddHandler m_statusForm.Closing, AddressOf form_Closing
            AddHandler m_statusForm.Activated, AddressOf form_Activated

            m_statusForm.ProgressBar.Minimum = _minimum
            m_statusForm.ProgressBar.Maximum = _maximum
            ' Title, range and value set before Show are applied here. The value is raised to at
            ' least the minimum: minimum 0 with value -5 gives 0.
            m_statusForm.ProgressBar.Value = Math.Max(_minimum, m_ValuePercent)

            If ownerForm IsNot Nothing Then
                m_statusForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                ' Centers the dialog on its owner: an owner at Left 100 with Width 800 and a
                ' 300-wide dialog give Left = 100 + (800 - 300) \ 2 = 350.
                m_statusForm.Left = ownerForm.Left + (ownerForm.Width - m_statusForm.Width) \ 2
                m_statusForm.Top = ownerForm.Top + (ownerForm.Height - m_statusForm.Height) \ 2

            End If

            ' ShowDialog runs this thread's message loop until Close; the form is then disposed on
            ' the same thread.
            m_statusForm.ShowDialog()

            m_statusForm.Dispose()


        Catch ex As Exception
            Throw ex

        End Try
    End Sub


    Private Sub SetProgressValuePercent()
        m_statusForm.ProgressBar.Value = m_ValuePercent


    End Sub

    Private Sub SetMsgValue()
        m_statusForm.LblMsg.Text = _setMsg


    End Sub


    Private Sub ProgressClose()
        showed = False
        m_statusForm.Close()


    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Before Show, or after Close, no dialog is left to dispose.
        If m_statusForm IsNot Nothing AndAlso m_statusForm.IsHandleCreated Then
            m_statusForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf m_statusForm.Dispose))
        End If

    End Sub

    Private Sub SetTitle()
        If m_statusForm IsNot Nothing And Not m_statusForm.IsDisposed Then
            m_statusForm.Text = _title
        End If
    End Sub

    Private Sub SetProgressMaximun()
        If m_statusForm IsNot Nothing And Not m_statusForm.IsDisposed Then
            m_statusForm.ProgressBar.Maximum = _maximum
        End If
    End Sub

    Private Sub SetProgressMinimum()
        If m_statusForm IsNot Nothing And Not m_statusForm.IsDisposed Then
            m_statusForm.ProgressBar.Minimum = _minimum
        End If
    End Sub


    Private Sub form_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Any close not started by Close, such as the user's close button, is cancelled.
        If Not closing Then
            e.Cancel = True
        End If
    End Sub


    Private Sub form_Activated(ByVal sender As Object, ByVal e As EventArgs)
        ' The handler is removed at once, so only the first activation signals startEvent, which
        ' Show closes right after waking.
        RemoveHandler m_statusForm.Activated, AddressOf form_Activated
        startEvent.Set()
    End Sub


End Class
