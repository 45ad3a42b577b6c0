''' <summary>
''' Runs frmMain on its own STA thread so the dialog keeps repainting while the caller works.
''' Setters store the value and, once the form exists and until Close, pass it to that thread
''' with a blocking Invoke.
''' </summary>
Public Class ProgressDialog
    Implements IDisposable

    Private form As frmMain = Nothing
    Private startEvent As System.Threading.ManualResetEvent
    Private closing As Boolean = False
    Private startError As Exception

    Private ownerForm As System.Windows.Forms.Form
    Private thread As System.Threading.Thread

    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _value As Integer = 0
    Private _message As String = ""
    Private _title As String = ""
    Private _viewItem As String = String.Empty
    Private _viewIndex As Integer = 0

    Public Property Minimum() As Integer
        Get
            Return Me._minimum
        End Get

        Set(ByVal Value As Integer)
            Me._minimum = Value
            ' Before the form exists only the field is kept. Run copies Minimum, Maximum and Value
            ' into the bar, but not message, title or list changes.
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet, or is closed, so don't Invoke anything
            Else
                ' Invoke needs the window handle, and Show blocks until the form is activated. Set
                ' properties from other threads only before Show starts or after it returns.
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetProgressMinimum))
            End If

        End Set
    End Property

    Public Property Maximum() As Integer
        Get
            Return Me._maximum
        End Get

        Set(ByVal Value As Integer)
            Me._maximum = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet, or is closed, so don't Invoke anything
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetProgressMaximum))
            End If

        End Set
    End Property

    '''<summary>
    '''ProgressBar1の位置
    '''</summary>
    Public Property Value() As Integer
        Get
            Return Me._value
        End Get

        Set(ByVal Value As Integer)
            Me._value = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet, or is closed, so don't Invoke anything
            Else
                ' The assigned number is not what the bar shows. For example, with
                ' Common.jobCounter at 2, any assignment moves the counter to 3 and the bar shows
                ' 3.
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetProgressValue))
            End If
        End Set
    End Property

    '''<summary>
    '''インスト－ルのメッセージ表示
    '''</summary>
    Public Property Message() As String
        Get
            Return Me._message
        End Get

        Set(ByVal Value As String)
            Me._message = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet or is closed,so don't Invoke anything.
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetMessage))
            End If
        End Set
    End Property

    '''<summary>
    '''実行する内容を表示する
    '''</summary>
    Public Property ViewItem() As String
        Get
            Return Me._viewItem
        End Get

        Set(ByVal Value As String)
            Me._viewItem = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet or is closed,so don't Invoke anything.
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetListView))
            End If
        End Set
    End Property

    '''<summary>
    '''処理中のトリガー
    '''</summary>
    '''<remarks>処理中のトリガー</remarks>
    Public Property ImageNow() As Integer
        Get
            Return Me._viewIndex
        End Get

        Set(ByVal Value As Integer)
            ' ImageNow, ImageOK and ImageError share one index field. Each must name an existing
            ' zero-based ListView row, and each sets that row's icon to 0, 1 or 2 respectively.
            Me._viewIndex = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet or is closed,so don't Invoke anything.
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetListViewImageNow))
            End If
        End Set
    End Property

    '''<summary>
    '''処理成功のトリガー
    '''</summary>
    '''<remarks>処理成功のトリガー</remarks>
    Public Property ImageOK() As Integer
        Get
            Return Me._viewIndex
        End Get

        Set(ByVal Value As Integer)
            Me._viewIndex = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet or is closed,so don't Invoke anything.
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetListViewImageOK))
            End If
        End Set
    End Property

    '''<summary>
    '''処理エラーのトリガー
    '''</summary>
    '''<remarks>処理エラーのトリガー</remarks>
    Public Property ImageError() As Integer
        Get
            Return Me._viewIndex
        End Get

        Set(ByVal Value As Integer)
            Me._viewIndex = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet or is closed,so don't Invoke anything.
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetListViewImageError))
            End If
        End Set
    End Property

    '''<summary>
    '''フォームのタイトルバーに表示する
    '''</summary>
    Public Property WindowTitle() As String
        Get
            Return Me._title
        End Get

        Set(ByVal Value As String)
            Me._title = Value
            If Me.form Is Nothing OrElse Me.closing Then
                'Form has not been created yet or is closed,so don't Invoke anything.
            Else
                Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.SetWindowTitle))
            End If
        End Set
    End Property

    Public Sub Show(ByVal owner As System.Windows.Forms.Form)
        Try
            Me.startEvent = New System.Threading.ManualResetEvent(False)
            Me.ownerForm = owner
            Me.thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Me.Run))
            ' Background, so an open dialog never keeps the process alive. Windows Forms needs
            ' STA.
            Me.thread.IsBackground = True
            Me.thread.SetApartmentState(System.Threading.ApartmentState.STA)
            Me.thread.Start()

            ' Returns only after form_Activated signals that the dialog is up and can take Invoke
            ' calls, or after Run has failed to put it up.
            Me.startEvent.WaitOne()
            If Me.startError IsNot Nothing Then Throw Me.startError
        Catch ex As Exception
            ' Callers get a plain Exception carrying the original message and stack trace. The
            ' original exception type is lost.
            Throw New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
        End Try
    End Sub

    '''<summary>
    '''待機用のプログレス・バーを表示する
    '''</summary>
    Public Sub ShowProgress()
        Show(Nothing)
    End Sub

    Private Sub Run()
        Try
            Me.form = New frmMain()
            Me.form.Timer1.Start()
            Me.form.Timer1.Interval = 500

            ' Only Close() can end the dialog; any other close request, such as Alt+F4, is
            ' cancelled in form_Closing.
            AddHandler Me.form.Closing, New System.ComponentModel.CancelEventHandler(AddressOf Me.form_Closing)
            AddHandler Me.form.Activated, AddressOf form_Activated

            Me.form.ProgressBar1.Minimum = Me._minimum
            Me.form.ProgressBar1.Maximum = Me._maximum
            Me.form.ProgressBar1.Value = Me._value

            ' Runs the dialog's message loop on this thread until Close(). The form is disposed
            ' here afterwards.
            Me.form.ShowDialog()

            Me.form.Dispose()
        Catch ex As System.Threading.ThreadAbortException
            ' Mono aborts this background thread at process end; the abort ends it quietly here.
        Catch ex As Exception
            ' Until the dialog is up, Show waits for it and throws this error to its caller.
            Me.startError = New Exception(ex.Message.ToString & vbCrLf & ex.StackTrace.ToString)
            If Me.startEvent.WaitOne(0) Then Throw Me.startError
            Me.startEvent.Set()
        End Try

    End Sub

    Public Sub Close()
        ' The flag must be set before Close runs on the form thread, or form_Closing cancels it.
        Me.closing = True
        Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.form.Close))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Before Show there is no form, and after Close, Run disposes it itself.
        If Me.form Is Nothing OrElse Me.closing Then Return
        Me.form.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.form.Dispose))
    End Sub

    Private Sub SetProgressValue()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            ' Each call moves the shared step counter forward by one. The bar throws if the
            ' counter leaves the Minimum to Maximum range, and Invoke passes that throw to the
            ' setter's caller.
            Common.jobCounter += 1
            Me._value = Common.jobCounter
            Me.form.ProgressBar1.Value = Me._value
        End If
    End Sub

    Private Sub SetWindowTitle()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            Me.form.Text = Me._title
        End If
    End Sub

    Private Sub SetMessage()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            'レイブルのテキストは実行する内容を合わせる
            Me.form.Label2.Text = Me._message
        End If
    End Sub

    Private Sub SetListView()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            ' New rows show icon 3 until a step marks them.
            Me.form.ListView1.Items.Add(Me._viewItem, 3)
        End If
    End Sub

    Private Sub SetListViewImageNow()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            Me.form.ListView1.Items.Item(Me._viewIndex).ImageIndex = 0
        End If
    End Sub

    Private Sub SetListViewImageOK()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            Me.form.ListView1.Items.Item(Me._viewIndex).ImageIndex = 1
        End If
    End Sub

    Private Sub SetListViewImageError()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            Me.form.ListView1.Items.Item(Me._viewIndex).ImageIndex = 2
        End If
    End Sub

    Private Sub SetProgressMaximum()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            Me.form.ProgressBar1.Maximum = Me._maximum
        End If
    End Sub

    Private Sub SetProgressMinimum()
        If Not Me.form Is Nothing And Me.form.IsDisposed = False Then
            Me.form.ProgressBar1.Minimum = Me._minimum
        End If
    End Sub

    Private Sub form_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Not Me.closing Then
            e.Cancel = True
        End If
    End Sub

    Private Sub form_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Removed on first activation so the start event is signalled only once. The new delegate
        ' matches the added one by method and target.
        RemoveHandler Me.form.Activated, New System.EventHandler(AddressOf Me.form_Activated)
        Me.startEvent.Set()
    End Sub

    Public Sub MessageBoxShow(ByVal Msg As String, ByVal Title As String, ByVal icon As MsgBoxStyle)

        Try
            ' SystemModal keeps the box above all windows, since no owner is given. The flags are
            ' added, so icon must not already include SystemModal.
            MsgBox(Msg, icon + MsgBoxStyle.SystemModal, Title)
        Catch ex As Exception
        End Try
    End Sub
End Class
