''' <summary>
''' Runs a FrmProgress dialog on its own background thread so the calling thread stays free to
''' report progress. Show starts that thread and blocks on a ManualResetEvent until the dialog is
''' first activated, or until Run fails, in which case the error is rethrown to the caller. Property
''' setters store the value in a field and, once the form exists, use Invoke to apply it on the
''' dialog's thread. The dialog can only be closed through Close, which sets a flag that the Closing
''' handler checks. A second Show on the same instance throws.
''' </summary>
Public Class ProgressBarControl : Implements IDisposable
    Private m_statusForm As FrmProgress
    ''' <summary>
    ''' Bar value in the Minimum to Maximum range, 0 to 100 by default. Run copies it into the bar
    ''' at startup, and SetProgressValuePercent copies it on later changes.
    ''' </summary>
    Private m_ValuePercent As Integer                      'プログレスバー変数
    Private _setMsg As String                  '後で追加
    ''' <summary>
    ''' Show waits on this event. Either form_Activated or Run's catch block signals it.
    ''' </summary>
    Private startEvent As System.Threading.ManualResetEvent
    Private showed As Boolean = False
    ''' <summary>
    ''' Only Close sets this. While it is false, form_Closing cancels every close attempt, and
    ''' Dispose skips disposing the form once it is true.
    ''' </summary>
    Private closing As Boolean = False
    Private ownerForm As System.Windows.Forms.Form
    Private thread As System.Threading.Thread
    ''' <summary>
    ''' Written on the dialog thread in Run and read by Show after the wait completes.
    ''' </summary>
    Private runError As System.Exception

    '変数を外部で参照可能にする
    Public Property ValuePercent() As Integer
        '外部への公開設定
        Get
            Return m_ValuePercent
        End Get

        Set(ByVal Value As Integer)
            '受け取った値をメンバ変数にセット
            m_ValuePercent = Value

            ' Before Show the value is only stored, and Run applies it when it builds the form.
            ' Invoke blocks until the dialog thread has run the update.
            If Not (m_statusForm Is Nothing) Then
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetProgressValuePercent))
            End If
        End Set
    End Property

    '後で追加
    '変数を外部で参照可能にする
    Public Property SetMsg() As String
        '外部への公開設定
        Get
            Return _setMsg
        End Get
        Set(ByVal Value As String)
            '受け取った値をメンバ変数にセット
            _setMsg = Value

            If Not (m_statusForm Is Nothing) Then
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetMsgValue))
            End If

        End Set
    End Property

#Region "変数"

    Private _title As String = "進行状況"
    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _message As String = ""
#End Region

#Region "プロパティ"

    Public Property Title() As String
        Get
            Return _title
        End Get

        Set(ByVal Value As String)
            _title = Value
            If Not (m_statusForm Is Nothing) Then
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetTitle))
            End If
        End Set
    End Property

    '最小値
    Public Property Minimum() As Integer
        Get
            Return _minimum
        End Get

        Set(ByVal Value As Integer)
            _minimum = Value

            If Not (m_statusForm Is Nothing) Then
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetProgressMinimum))
            End If
        End Set
    End Property

    '最大値
    Public Property Maximum() As Integer
        Get
            Return _maximum
        End Get

        Set(ByVal Value As Integer)
            _maximum = Value

            If Not (m_statusForm Is Nothing) Then
                m_statusForm.Invoke(New MethodInvoker(AddressOf SetProgressMaximum))
            End If
        End Set
    End Property
#End Region

#Region "プログレスバーのコントロール"

    '終了
    Public Sub [Close]()
        Try
            If Not (m_statusForm Is Nothing) Then
                closing = True
                ' Setting closing first lets form_Closing allow this close. Run then disposes the
                ' form once ShowDialog returns.
                m_statusForm.Invoke(New MethodInvoker(AddressOf m_statusForm.[Close]))
            End If

        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    '起動（ステータスバーを表示するFormを指定する）
    Public Overloads Sub Show(ByVal owner As System.Windows.Forms.Form)
        If (showed) Then
            Throw New System.Exception("ダイアログは一度表示されています。")
        End If

        showed = True

        ' Created before the thread starts so that Run and form_Activated have an event to signal.
        startEvent = New System.Threading.ManualResetEvent(False)

        'スレッドで実行
        ownerForm = owner

        thread = New System.Threading.Thread(AddressOf Run)
        thread.IsBackground = True
        thread.Start()

        ' Waiting until the dialog is activated ensures that the form exists and has a handle
        ' before any setter calls Invoke on it.
        startEvent.WaitOne()
        If runError IsNot Nothing Then
            Throw runError
        End If
    End Sub

    '起動（オーナーなし）
    Public Overloads Sub Show()
        ' With no owner, Run skips centering and the form keeps its default start position.
        Show(Nothing)
        Return
    End Sub
#End Region


    Private Sub Run()
        Try
            m_statusForm = New FrmProgress()

            'プロパティを初期化する
            m_statusForm.Text = _title
            AddHandler m_statusForm.Closing, AddressOf Me.form_Closing
            AddHandler m_statusForm.Activated, AddressOf Me.form_Activated

            m_statusForm.ProgressBar.Minimum = _minimum
            m_statusForm.ProgressBar.Maximum = _maximum
            m_statusForm.ProgressBar.Value = m_ValuePercent

            'オーナーが指定されている場合は、その中央に表示されるようにする
            If Not (ownerForm Is Nothing) Then
                m_statusForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                ' Integer division centers the dialog. For example, an owner at Left 100 with
                ' Width 800 and a dialog of Width 300 gives 100 + (500 \ 2) = 350.
                m_statusForm.Left = ownerForm.Left + ((ownerForm.Width - m_statusForm.Width) \ 2)
                m_statusForm.Top = ownerForm.Top + ((ownerForm.Height - m_statusForm.Height) \ 2)
            End If

            ' ShowDialog runs this thread's message loop until the form closes, so this thread
            ' owns the form.
            m_statusForm.ShowDialog()
            ' Reached after Close, which is why Dispose leaves the form alone when closing is set.
            m_statusForm.Dispose()

        Catch ex As System.Exception
            ' Show rethrows it on the caller's thread; Close and the setters then leave the form
            ' alone.
            runError = ex
            m_statusForm = Nothing
            ' Without this signal, Show would wait forever for an activation that never happens.
            startEvent.[Set]()
        End Try
    End Sub

    'プログレスバーの数値を変更
    Private Sub SetProgressValuePercent()
        ' Called through Invoke, so it runs on the dialog's thread.
        m_statusForm.ProgressBar.Value = m_ValuePercent
    End Sub
    Private Sub SetMsgValue()
        m_statusForm.LblMsg.Text = _setMsg
    End Sub

    Private Sub ProgressClose()
        showed = False
        m_statusForm.Close()
    End Sub

#Region "IDisposable Support"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After Close, Run disposes the form itself once ShowDialog returns.
        If m_statusForm IsNot Nothing AndAlso Not closing Then
            ' Used when Close was never called; the form is disposed on its owning thread.
            m_statusForm.Invoke(New MethodInvoker(AddressOf m_statusForm.Dispose))
        End If
        If startEvent IsNot Nothing Then
            startEvent.Close()
        End If
    End Sub


#End Region

#Region "プロパティを外部で変更された場合の処理の実行"
    'タイトルセット
    Private Sub SetTitle()
        If m_statusForm IsNot Nothing And Not m_statusForm.IsDisposed Then
            m_statusForm.Text = _title
        End If
    End Sub

    '最大値
    Private Sub SetProgressMaximum()
        If m_statusForm IsNot Nothing And Not m_statusForm.IsDisposed Then
            m_statusForm.ProgressBar.Maximum = _maximum
        End If
    End Sub

    '最小値
    Private Sub SetProgressMinimum()
        If m_statusForm IsNot Nothing And Not m_statusForm.IsDisposed Then
            m_statusForm.ProgressBar.Minimum = _minimum
        End If
    End Sub
#End Region

    Private Sub form_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Not (closing) Then
            ' Cancels closes the user starts, such as clicking the window's close button.
            e.Cancel = True
        End If
    End Sub

    Private Sub form_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Activated fires whenever the form regains focus. Removing the handler limits the signal
        ' to the first activation.
        RemoveHandler m_statusForm.Activated, AddressOf Me.form_Activated
        startEvent.[Set]()
    End Sub
End Class
