' Runs a tray-resident Windows Forms window that drives step-mail delivery from an endless 100 ms
' polling loop on mainBackgroundWorker. That loop starts four child workers: msgBackgroundWorker
' reads notices from a message file, lockBackgroundWorker rewrites the lock file,
' scheduleBackgroundWorker fills the schedule pool, and sendBackgroundWorker mails the merged
' delivery list. Shared Boolean flags carry state between the UI thread and these workers: pause
' and abort come from buttons or file notices, send readiness comes from the scheduler's result,
' and parameter reloads are requested at load or by a notice. The lock, schedule and send workers
' run only when _lockOwnership was granted at load. Worker threads reach the UI through Me.Invoke
' with typed delegates, and a separate OLE DB log database can be browsed or purged by date range.
Imports System.ComponentModel
Imports RL3.Utilities

''' <summary>
''' The run-state fields above are Shared, so every worker thread sees the same values.
''' _schedulePause, _sendAbort and _readParameter are set from UI events or notices and read by the
''' main loop. _sendDoReady is set when the scheduler completes with a positive count and cleared
''' after each send run. _schedulepoolList is filled by StepScheduler and drained into
''' _stepdeliverList, which MailSender works on. _lockOwnership is assigned only in MainForm_Load,
''' so ownership is fixed for the whole session.
''' </summary>
Public Class MainForm
    Inherits RL3.Windows.Forms.BaseForm

    '-----------------------------------------------------------------------
    'Windowsメッセージの定義用定数
    '-----------------------------------------------------------------------
    'セッション終了（シャットダウン・ログオフ）の問い合わせを示す
    Private Shared WM_QUERYENDSESSION As Integer = &H11
    '呼び出し元からのウィンドウの終了を示す
    Private Shared WM_CLOSE As Integer = &H10
    'アプリケーションのシャットダウンを示す
    Private Shared WM_ENDSESSION As Integer = &H16
    '何らかのシステムコマンドが実行されたことを示す
    Private Shared WM_SYSCOMMAND As Integer = &H112
    'ウィンドウの「閉じる」コマンドを示す
    Private Shared SC_CLOSE As Integer = &HF060

    'システムがシャットダウンするかどうか
    Private Shared _systemShutdown As Boolean = False

    '起動フォルダ
    Protected Shared _applicationPath As String = String.Empty
    'ロックファイル所有権
    Protected Shared _lockOwnership As Boolean = False
    'ロックファイル
    Protected Shared StepLocker As New FileChecker
    'パラメーター反映
    Protected Shared _readParameter As Boolean = False
    '配信準備完了
    Protected Shared _sendDoReady As Boolean = False
    'スケジュール一時停止
    Protected Shared _schedulePause As Boolean = False
    '配信中断要求
    Protected Shared _sendAbort As Boolean = False
    '配信中アラート発生
    Protected Shared _sendAlert As Boolean = False

    'ドリームデータベース接続文字列ビルダー
    Protected Shared _dreamConnectionStringBuilder As OleDbConnectionStringBuildHelper = Nothing
    'メールデータベース接続文字列ビルダー
    Protected Shared _mailConnectionStringBuilder As OleDbConnectionStringBuildHelper = Nothing

    'スケジュールリスト(スケジュール抽出)
    Protected Shared _schedulepoolList As ScheduleCollection = Nothing
    'スケジュールリスト(送信作業)
    Protected Shared _stepdeliverList As ScheduleCollection = Nothing

    '送信総数
    Protected Shared _totalCount As Long = 0
    '送信成功数
    Protected Shared _successCount As Long = 0
    '送信失敗数
    Protected Shared _failCount As Long = 0

    ''' <summary>
    ''' These are image keys for the tray icon. flickerTimer_Tick alternates between _idlingIcon and
    ''' _flickeringIcon. NotifyIconShowBalloon switches _flickeringIcon to the error or warning key,
    ''' so the blink always pairs the idle image with the latest alert image.
    ''' </summary>
    Protected _idlingIcon As String = NOTIFY_ICON_IDLE
    Protected _flickeringIcon As String = NOTIFY_ICON_IDLE
    Protected _mailingIcon As String = NOTIFY_ICON_SEND
    ''' <summary>
    ''' This is the toggle for flickerTimer_Tick. A value of 0 means the next tick shows the idle
    ''' icon and sets 1; a value of 1 means the next tick shows the alert icon and sets 0.
    ''' </summary>
    Protected _flickeringState As Integer = 0

    ''' <summary>
    ''' The monitor window is created lazily by mainWorkerMonitor or subWorkerMonitor on the first
    ''' message and closed in MainForm_FormClosed if it exists.
    ''' </summary>
    Protected _monitorForm As MonitorForm

    ''' <summary>
    ''' These are the notices read from the stepmail_appmsg file.
    ''' msgBackgroundWorker_RunWorkerCompleted compares the read text to these constants with Select
    ''' Case, so only an exact match has any effect; any other text, including an empty string, is
    ''' ignored.
    ''' </summary>
    Protected Const APP_NOTICE_EXIT_REQUEST As String = "mod exit request."
    Protected Const APP_NOTICE_REFRESH_PARAM_REQUEST As String = "mod refresh param request."
    Protected Const APP_NOTICE_PROCESS_PAUSE_REQUEST As String = "mod process pause request."
    Protected Const APP_NOTICE_PROCESS_START_REQUEST As String = "mod process start request."

    ''' <summary>
    ''' These are the notices written to the stepmail_modmsg file through PostModuleMessage.
    ''' MOD_NOTICE_REFRESH is posted at the end of every send run, whatever its outcome.
    ''' </summary>
    Protected Const MOD_NOTICE_REFRESH As String = "app stepmail refresh."
    Protected Const MOD_NOTICE_ERRROR As String = "app stepmail error."
    Protected Const MOD_NOTICE_PAUSED As String = "app stepmail paused."
    Protected Const MOD_NOTICE_STARTED As String = "app stepmail started."

    ''' <summary>
    ''' These are keys looked up by name in the form's image lists for the tray icon, status label
    ''' and pause button. A key that differs from the stored image name by even one character finds
    ''' no image.
    ''' </summary>
    Protected Const NOTIFY_ICON_IDLE As String = "Calendar Green16.png"
    Protected Const NOTIFY_ICON_SEND As String = "Send (Email) Forward16.png"
    Protected Const NOTIFY_ICON_ERROR As String = "Calendar Cancel16.png"
    Protected Const NOTIFY_ICON_WARNING As String = "Calendar Alert16.png"
    Protected Const STATUS_ICON_RUN As String = "Enable Convex24.png"
    Protected Const STATUS_ICON_STOP As String = "Forbidden24.png"
    Protected Const STATUS_ICON_SEARCH As String = "Calendar Search24.png"
    Protected Const STATUS_ICON_SEND As String = "Send (Email) Forward24.png"
    ''' <summary>
    ''' These list icons are shared by resultListView, errorListView and the icon column of
    ''' logDataGridView. Info and Complete alerts both use LISTVIEW_ICON_INFO; LISTVIEW_ICON_SUCCESS
    ''' is not referenced by the code below.
    ''' </summary>
    Protected Const LISTVIEW_ICON_SUCCESS As String = "109_AllAnnotations_Complete_16x16_72.png"
    Protected Const LISTVIEW_ICON_INFO As String = "109_AllAnnotations_Info_16x16_72.png"
    Protected Const LISTVIEW_ICON_ERROR As String = "109_AllAnnotations_Error_16x16_72.png"
    Protected Const LISTVIEW_ICON_WARNING As String = "109_AllAnnotations_Warning_16x16_72.png"

    ''' <summary>
    ''' AddErrorMessageInfo maps Warning and Error to their own icon and label. Nothing and Info
    ''' both fall to the Case Else branch and show as an information row.
    ''' </summary>
    Public Enum EnumErrorLevel As Integer
        [Nothing] = 0
        Info = 1
        Warning = 2
        [Error] = 3
    End Enum


    ''' <summary>
    ''' Intercepts the title-bar close command. SC_CLOSE minimizes the window and returns without
    ''' calling the base handler, so the form stays alive and MainForm_SizeChanged then hides it to
    ''' the tray. A session-end query only records _systemShutdown, and every other message,
    ''' WM_CLOSE included, still reaches MyBase.WndProc so the normal closing events run.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg
            Case WM_QUERYENDSESSION
                Logger.DebugOut("[MainForm]WM_QUERYENDSESSION")
                _systemShutdown = True
            Case WM_ENDSESSION
                Logger.DebugOut("[MainForm]WM_ENDSESSION")
            Case WM_SYSCOMMAND
                ' Only the close command is swallowed here; other system commands such as
                ' minimize, maximize or move fall through to the base handler.
                If m.WParam.ToInt32() = SC_CLOSE Then
                    Logger.DebugOut("[MainForm]SC_CLOSE")
                    Me.WindowState = FormWindowState.Minimized
                    Return
                End If
            Case WM_CLOSE
                Logger.DebugOut("[MainForm]WM_CLOSE")
        End Select

        MyBase.WndProc(m)

    End Sub


    ''' <summary>
    ''' Sends main-loop progress text to the monitor window's main-thread pane. The window receives
    ''' every message whether or not it is visible, and it is shown only when
    ''' SystemParameter.DebugMonitor is on. Its caller, mainBackgroundWorker_ProgressChanged, asks
    ''' for a timestamp.
    ''' </summary>
    Protected Sub mainWorkerMonitor(ByVal message As String, ByVal addDate As Boolean)

        If _monitorForm Is Nothing Then
            _monitorForm = New MonitorForm
        End If

        _monitorForm.MainThreadMessage(message, addDate)
        If SystemParameter.DebugMonitor Then
            _monitorForm.Show()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same pattern as mainWorkerMonitor but writes to the sub-thread pane. LogOutput
    ''' feeds it without a timestamp.
    ''' </summary>
    Protected Sub subWorkerMonitor(ByVal message As String, ByVal addDate As Boolean)

        If _monitorForm Is Nothing Then
            _monitorForm = New MonitorForm
        End If

        _monitorForm.SubThreadMessage(message, addDate)
        If SystemParameter.DebugMonitor Then
            _monitorForm.Show()
        End If

    End Sub


    ''' <summary>
    ''' The delegate signature matches subWorkerMonitor, so LogOutput can marshal the call to the UI
    ''' thread through Invoke.
    ''' </summary>
    Public Delegate Sub LogOutputHandler(ByVal message As String, ByVal addDate As Boolean)

    ''' <summary>
    ''' Handles Logger.LogOutput, which can fire on any worker thread. DEBUG-level messages are
    ''' dropped. Other messages are marshaled with a synchronous Invoke because the monitor window
    ''' is a control, so the logging thread waits until the UI thread has taken the message.
    ''' </summary>
    Protected Sub LogOutput(ByVal lv As Logger.LEVEL, ByVal message As String)

        If lv <> Logger.LEVEL.DEBUG Then

            If Me.InvokeRequired Then
                Dim handler As New LogOutputHandler(AddressOf subWorkerMonitor)
                Me.Invoke(handler, New Object() {message, False})
            Else
                subWorkerMonitor(message, False)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Prepares the UI and shared state, then starts the main loop last. The loop reads the
    ''' connection builders, both schedule lists, _lockOwnership and _readParameter as soon as it
    ''' runs. Any exception stops the setup where it happens and leaves the main loop unstarted. The
    ''' error is then shown in the error list, and the progress bar is left in block style instead
    ''' of marquee.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        Logger.DebugOut("[MainForm_Load]")

        Dim ex As Exception

        Try

            ' The handler is subscribed first so that log output from the rest of the setup
            ' already reaches the monitor. MainForm_FormClosed removes it again.
            AddHandler Logger.LogOutput, AddressOf LogOutput

            Me.Text = SharedParameter.ApplicatonName
            informationLabel.Text = String.Empty

            ' The abort controls stay hidden until SendProcessBegin calls EnableAbort for a send
            ' run.
            DisableAbort()
            ResetSendTaskInfo()
            ResetResultMessageInfo()
            ResetErrorMessageInfo()

            ' Both pickers start at today, so the first log view, SendLogRead with no arguments,
            ' shows only today's entries.
            With startDTPicker
                .MinDate = SharedParameter.MostMinDate
                .MaxDate = SharedParameter.MostMaxDate
                .Value = Date.Today
            End With

            With lastDTPicker
                .MinDate = SharedParameter.MostMinDate
                .MaxDate = SharedParameter.MostMaxDate
                .Value = Date.Today
            End With

            ' The window starts hidden, with only the tray icon visible. The Open menu item or a
            ' left double-click on the icon brings it up.
            Me.Hide()

            ' The startup path is forced to end with a backslash so that file names such as
            ' stepmail_locked and the database path can be appended by plain concatenation.
            _applicationPath = Utilities.AddBackslashEndsWith(Application.StartupPath, "\")
            Logger.DebugOut("_applicationPath:" & _applicationPath)

            dreamLog.ApplicationPath = _applicationPath
            dreamLog.FunctionArg02 = "起動"
            dreamLog.Write()

            ' The builders and lists are Shared, so they are created only if still Nothing and an
            ' existing instance is reused.
            If _dreamConnectionStringBuilder Is Nothing Then
                _dreamConnectionStringBuilder = New OleDbConnectionStringBuildHelper
            End If

            With _dreamConnectionStringBuilder
                ' The pieces are concatenated without any separator, so
                ' SharedParameter.DatabasePath has to carry its own trailing separator for the
                ' full file path to be valid.
                .Database = _applicationPath & SharedParameter.DatabasePath & SharedParameter.DreamDatabase
                .Password = SharedParameter.DatabasePassword
                .Build()
            End With

            If _mailConnectionStringBuilder Is Nothing Then
                _mailConnectionStringBuilder = New OleDbConnectionStringBuildHelper
            End If

            With _mailConnectionStringBuilder
                .Database = _applicationPath & SharedParameter.DatabasePath & SharedParameter.MailDatabase
                .Password = SharedParameter.DatabasePassword
                .Build()
            End With

            If _schedulepoolList Is Nothing Then
                _schedulepoolList = New ScheduleCollection
            End If

            If _stepdeliverList Is Nothing Then
                _stepdeliverList = New ScheduleCollection
            End If

            ' The lock file sits in the startup folder and is tagged with UniqueName. The Boolean
            ' from CheckedOwnership(True) decides, for the whole session, whether this instance
            ' writes the lock, schedules and sends, and whether it releases the lock on close.
            StepLocker.FileName = _applicationPath & "stepmail_locked"
            StepLocker.Unique = SharedParameter.UniqueName
            _lockOwnership = StepLocker.CheckedOwnership(True)

            ' This makes the first loop pass call SystemParameter.Read and announce the start. The
            ' reload happens earlier in the same pass than the ScheduleInterval check that depends
            ' on it.
            _readParameter = True

            ' Clears any module notice left from a previous run before this session posts its own.
            DeleteModuleMessage()
            mainBackgroundWorker.RunWorkerAsync()

        Catch ex
            Logger.WarnOut("[MainForm_Load->Catch]", ex)

            ' AddErrorMessageInfo also switches TabControl2 to the error tab, so a failed start is
            ' visible once the window is opened.
            AddErrorMessageInfo(EnumErrorLevel.Error, ex.Message, "MainForm")
            scheduleProgressBar.Style = ProgressBarStyle.Blocks
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Each resize repaints the tab control and its pages.
    ''' </summary>
    Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        Logger.DebugOut("[MainForm_Resize]")
        TabControl1.Refresh()
    End Sub

    ''' <summary>
    ''' Any minimize, whether from the minimize button or from the close command that WndProc turns
    ''' into a minimize, hides the window so that only the tray icon remains.
    ''' </summary>
    Private Sub MainForm_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
        Logger.DebugOut("[MainForm_SizeChanged]")

        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Keeps pumping UI messages with DoEvents until the main loop has stopped. The loop calls
    ''' Me.Invoke while it shuts down its children, and those calls can only complete if the UI
    ''' thread keeps processing messages. The main loop notices the request only at its
    ''' CancellationPending check, so closing also waits for any child workers it has to stop first.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Logger.DebugOut("[MainForm_FormClosing]" & e.CloseReason.ToString)

        With mainBackgroundWorker
            While .IsBusy
                Application.DoEvents()
                .CancelAsync()
            End While
        End With

    End Sub

    ''' <summary>
    ''' Releases the lock file only if this instance acquired ownership at load, so a second
    ''' instance that was refused ownership leaves the owner's lock in place.
    ''' </summary>
    Private Sub MainForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Logger.DebugOut("[MainForm_FormClosed]" & e.CloseReason.ToString)

        If _lockOwnership Then
            StepLocker.Release()
        End If

        ' Detaching the handler stops Logger from invoking LogOutput on a form that is going away.
        RemoveHandler Logger.LogOutput, AddressOf LogOutput

        If _monitorForm IsNot Nothing Then
            _monitorForm.Close()
        End If

        notifyIcon.Icon = Nothing

    End Sub

    ''' <summary>
    ''' Shows the hidden form, restores it if it is minimized and brings it to the front.
    ''' notifyIcon_MouseDoubleClick calls this for a left double-click.
    ''' </summary>
    Private Sub openToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openToolStripMenuItem.Click

        Logger.DebugOut("[openToolStripMenuItem_Click]")

        Me.Show()

        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
        End If

        Me.Activate()

    End Sub

    ''' <summary>
    ''' Toggles _schedulePause and rebuilds the menu text, button caption and image, progress-bar
    ''' style and status line to match the new state. While paused, the main loop cancels the
    ''' schedule and send workers on its next pass. msgBackgroundWorker_RunWorkerCompleted also
    ''' calls this with sender Nothing, but only when the requested state differs from the current
    ''' one, because every call flips the state.
    ''' </summary>
    Private Sub pauseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pauseToolStripMenuItem.Click, pauseButton.Click
        Logger.DebugOut("[pauseToolStripMenuItem_Click]")

        Dim message As String = String.Empty
        Dim tipIcon As ToolTipIcon = ToolTipIcon.None
        Dim menuString As String = String.Empty
        Dim buttonString As String = String.Empty
        Dim buttonIcon As String = String.Empty
        Dim barStyle As ProgressBarStyle = ProgressBarStyle.Blocks
        Dim formString As String = String.Empty
        Dim nextString As String = String.Empty

        ' The button is disabled while its caption and image change and re-enabled at the end, so
        ' a quick double click cannot toggle twice mid-update.
        pauseButton.Enabled = False

        If _schedulePause Then

            _schedulePause = False

            message = "配信スケジュール監視を開始しました。"
            tipIcon = ToolTipIcon.Info

            menuString = "配信スケジュール監視を停止"
            buttonString = "監視停止"
            buttonIcon = STATUS_ICON_STOP

            barStyle = ProgressBarStyle.Marquee

            ' The status line and the dream log entry use a single-line form of the message. The
            ' resume message has no line break, so Replace leaves it as it is.
            formString = message.Replace(vbCrLf, " ")
            nextString = STATUS_ICON_RUN

        Else

            _schedulePause = True

            ' The pause message has two lines in the balloon; the Replace below joins them with a
            ' space for the status label and the log entry.
            message = "配信スケジュール監視を停止しました。" & vbCrLf & _
                      "再開するまで配信は行われません。"
            tipIcon = ToolTipIcon.Warning

            menuString = "配信スケジュール監視を再開"
            buttonString = "監視再開"
            buttonIcon = STATUS_ICON_RUN

            barStyle = ProgressBarStyle.Blocks

            formString = message.Replace(vbCrLf, " ")
            nextString = STATUS_ICON_STOP

        End If

        pauseToolStripMenuItem.Text = menuString
        scheduleProgressBar.Style = barStyle
        pauseButton.Text = "　　" & buttonString
        pauseButton.ImageKey = buttonIcon
        pauseButton.Enabled = True

        ' A Warning icon starts the tray flicker through NotifyIconShowBalloon when pausing. The
        ' Info icon used on resume turns the flicker off.
        NotifyIconShowBalloon(message, tipIcon)
        ' This status text is always red, unlike the black searching and sending messages that the
        ' main loop writes.
        DispThreadMessage(formString, Color.Red, nextString)

        Logger.InfoOut("[MainForm][pauseToolStripMenuItem_Click]" & message)

        dreamLog.FunctionArg02 = formString
        dreamLog.Write()

    End Sub

    ''' <summary>
    ''' Only sets _sendAbort. On its next pass the main loop cancels sendBackgroundWorker, waits
    ''' until it is idle and clears the flag. No new send run can start while the flag is set, and
    ''' the scheduler is not affected.
    ''' </summary>
    Private Sub abortToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles abortToolStripMenuItem.Click, abortButton.Click
        Logger.DebugOut("[abortToolStripMenuItem_Click]")
        dreamLog.FunctionArg02 = "メール送信を中断"
        dreamLog.Write()
        _sendAbort = True
    End Sub

    ''' <summary>
    ''' EnableAbort is called from SendProcessBegin, so the abort controls appear only while a send
    ''' run is in progress.
    ''' </summary>
    Protected Sub EnableAbort()
        Logger.DebugOut("[EnableAbort]")
        abortButton.Visible = True
        abortToolStripMenuItem.Visible = True
    End Sub

    ''' <summary>
    ''' DisableAbort is called at load and from SendProcessCompleted.
    ''' </summary>
    Protected Sub DisableAbort()
        Logger.DebugOut("[DisableAbort]")
        abortButton.Visible = False
        abortToolStripMenuItem.Visible = False
    End Sub


    ''' <summary>
    ''' Unlike the title-bar button, which WndProc turns into a minimize, this handler really closes
    ''' the form. It asks first with No as the default button. On Yes it writes the exit entry and
    ''' calls Me.Close, which runs MainForm_FormClosing and waits for the workers.
    ''' </summary>
    Private Sub closeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles closeToolStripMenuItem.Click, closeToolStripMenuItem1.Click
        Logger.DebugOut("[closeToolStripMenuItem_Click]")

        Dim result As DialogResult = MessageBox.Show("終了すると、再度起動するまでステップメール配信が行われません。よろしいですか？", _
                                                        SharedParameter.ApplicatonName, _
                                                        MessageBoxButtons.YesNo, _
                                                        MessageBoxIcon.Exclamation, _
                                                        MessageBoxDefaultButton.Button2)

        If result = Windows.Forms.DialogResult.No Then
            Return
        End If

        dreamLog.FunctionArg02 = "終了(ユーザー操作)"
        dreamLog.Write()

        Me.Close()

    End Sub

    ''' <summary>
    ''' This delegate lets worker threads call NotifyIconShowBalloon through Me.Invoke.
    ''' </summary>
    Public Delegate Sub NotifyIconShowBalloonHandler(ByVal text As String, ByVal icon As ToolTipIcon)

    ''' <summary>
    ''' The balloon is shown only while the form is minimized. Error and Warning set the tooltip and
    ''' the alternate icon used by flickerTimer_Tick, and start the flicker timer. Other levels
    ''' restore the plain tooltip and stop the flicker timer.
    ''' </summary>
    Protected Sub NotifyIconShowBalloon(ByVal balloonText As String, ByVal tipIcon As ToolTipIcon)
        Logger.DebugOut("[NotifyIconShowBalloon]")

        ' Reading Me.WindowState ties this method to the UI thread. Worker threads reach it only
        ' through NotifyIconShowBalloonHandler and Invoke.
        If Me.WindowState = FormWindowState.Minimized Then
            notifyIcon.ShowBalloonTip(100000, SharedParameter.ApplicatonName, balloonText, tipIcon)
        End If

        If tipIcon = ToolTipIcon.Error OrElse tipIcon = ToolTipIcon.Warning Then

            If tipIcon = ToolTipIcon.Error Then
                notifyIcon.Text = "エラーが発生しました"
                _flickeringIcon = NOTIFY_ICON_ERROR
            Else
                notifyIcon.Text = "状態を確認してください"
                _flickeringIcon = NOTIFY_ICON_WARNING
            End If

            ' Only enabling happens here. flickerTimer_Tick then keeps alternating the icons until
            ' a balloon click, a double-click, or a later call with a level other than Error or
            ' Warning disables the timer.
            flickerTimer.Enabled = True

        Else

            notifyIcon.Text = SharedParameter.ApplicatonName

            flickerTimer.Enabled = False

        End If

    End Sub

    Public Delegate Sub NotifyIconChangeHandler(ByVal icon As String)

    ''' <summary>
    ''' The native call frees the icon handle that Bitmap.GetHicon allocates in NotifyIconChange.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Builds the tray icon from a 16-pixel image-list entry. The image is copied into a Bitmap,
    ''' turned into a native icon handle, wrapped by Icon.FromHandle and cloned, so that the icon
    ''' given to the tray does not depend on the handle or bitmap that are released below. Any
    ''' exception is logged as a warning and leaves the current tray icon as it was.
    ''' </summary>
    Protected Sub NotifyIconChange(ByVal iconKey As String)
        Logger.DebugOut("[NotifyIconChange]")

        Try

            Using img As Bitmap = New Bitmap(size16ImageList.Images(iconKey))
                Dim hIcon As IntPtr = img.GetHicon()
                Using ic As Icon = Icon.FromHandle(hIcon)
                    notifyIcon.Icon = CType(ic.Clone(), Icon)
                End Using
                ' The tray keeps its own copy; GetHicon's handle is freed here (Windows only has
                ' DestroyIcon).
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(hIcon)
            End Using

        Catch ex As Exception
            Logger.WarnOut("[MainForm][NotifyIconChange->Catch]", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Alternates the tray image on each tick. State 0 shows _idlingIcon and moves to 1; state 1
    ''' shows _flickeringIcon and moves back to 0. The timer is stopped around the swap and then
    ''' restarted, so the next interval is counted from the moment the icon changed. When flickering
    ''' is switched off, the icon stays on whichever image was shown last.
    ''' </summary>
    Private Sub flickerTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles flickerTimer.Tick
        Logger.DebugOut("[flickerTimer_Tick]")

        flickerTimer.Stop()

        If _flickeringState = 0 Then
            NotifyIconChange(_idlingIcon)
            _flickeringState = 1
        Else
            NotifyIconChange(_flickeringIcon)
            _flickeringState = 0
        End If

        flickerTimer.Start()

    End Sub

    Private Sub notifyIcon_BalloonTipShown(ByVal sender As Object, ByVal e As EventArgs) Handles notifyIcon.BalloonTipShown
        Logger.DebugOut("[notifyIcon_BalloonTipShown]")
    End Sub

    ''' <summary>
    ''' Clicking the balloon counts as acknowledging the alert and stops the flicker.
    ''' </summary>
    Private Sub notifyIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As EventArgs) Handles notifyIcon.BalloonTipClicked
        Logger.DebugOut("[notifyIcon_BalloonTipClicked]")
        flickerTimer.Enabled = False
    End Sub

    Private Sub notifyIcon_BalloonTipClosed(ByVal sender As Object, ByVal e As EventArgs) Handles notifyIcon.BalloonTipClosed
        Logger.DebugOut("[notifyIcon_BalloonTipClosed]")
        'バルーンチップを閉じる
        '・バルーンチップ上の「閉じる」ボタンをクリック
        '・バルーンチップを開いたままプログラムを終了
        '・NotifyIconコンポーネントを削除
    End Sub

    ''' <summary>
    ''' A double-click with any button stops the flicker, but only the left button also opens the
    ''' window.
    ''' </summary>
    Private Sub notifyIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles notifyIcon.MouseDoubleClick
        Logger.DebugOut("[notifyIcon_MouseDoubleClick]")

        flickerTimer.Enabled = False

        If e.Button = Windows.Forms.MouseButtons.Left Then
            openToolStripMenuItem_Click(openToolStripMenuItem, New EventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Keeps the start date no later than the end date by moving the end date along with the start.
    ''' That change fires lastDTPicker_ValueChanged, which finds the dates already in order and
    ''' stops there.
    ''' </summary>
    Private Sub startDTPicker_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles startDTPicker.ValueChanged
        If Date.Compare(lastDTPicker.Value, startDTPicker.Value) < 0 Then
            lastDTPicker.Value = startDTPicker.Value
        End If
    End Sub

    ''' <summary>
    ''' This mirrors startDTPicker_ValueChanged: moving the end date before the start date pulls the
    ''' start date back with it, and the chain stops after one step.
    ''' </summary>
    Private Sub lastDTPicker_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lastDTPicker.ValueChanged
        If Date.Compare(startDTPicker.Value, lastDTPicker.Value) > 0 Then
            startDTPicker.Value = lastDTPicker.Value
        End If
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Tab index 1 holds the log grid. Selecting it reloads the entries for the current picker
        ' range, and read errors are shown in a message box rather than passed on.
        If TabControl1.SelectedIndex = 1 Then
            Try
                logDataGridViewRefresh(SendLogRead())
            Catch ex As Exception
                MessageBox.Show("エラーが発生しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Logger.WarnOut("[TabControl1_SelectedIndexChanged->Catch]", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One handler serves the three log buttons, telling them apart by comparing the sender by
    ''' reference. The buttons do a full reload, a date-range reload, or a confirmed delete followed
    ''' by a range reload. A failure in SendLogDelete throws before the reload, so the grid keeps
    ''' its previous contents.
    ''' </summary>
    Private Sub logOperationButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles logAllButton.Click, logSearchButton.Click, logDeleteButton.Click

        Dim btn As Button = sender
        Dim confirmation As String
        Dim result As DialogResult

        Try

            If btn Is logAllButton Then

                logDataGridViewRefresh(SendLogRead(True))

            ElseIf btn Is logSearchButton Then

                logDataGridViewRefresh(SendLogRead())

            ElseIf btn Is logDeleteButton Then

                ' The dates are formatted with the invariant culture, so the slashes in yyyy/MM/dd
                ' stay slashes whatever the regional date separator is.
                confirmation = String.Format("{0} ～ {1} 間の送信履歴を削除します。よろしいですか？", _
                               startDTPicker.Value.ToString("yyyy/MM/dd", Globalization.DateTimeFormatInfo.InvariantInfo), _
                               lastDTPicker.Value.ToString("yyyy/MM/dd", Globalization.DateTimeFormatInfo.InvariantInfo))

                result = MessageBox.Show(confirmation, "履歴削除", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If result = Windows.Forms.DialogResult.Yes Then
                    SendLogDelete()
                    logDataGridViewRefresh(SendLogRead())
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("エラーが発生しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logger.WarnOut("[logOperationButton_Click->Catch]", ex)
        End Try

    End Sub


    ''' <summary>
    ''' Reads the log table from the step-mail log database, newest first, either whole or limited
    ''' to the picker range. The end bound is the last day plus 23:59:59, so choosing the same day
    ''' in both pickers returns that day from 00:00:00 through 23:59:59.
    ''' </summary>
    Protected Function SendLogRead(Optional ByVal allData As Boolean = False) As DataTable
        Logger.DebugOut("[SendLogRead]")

        Dim connectionStringBuilder As New OleDbConnectionStringBuildHelper
        Dim dt As New DataTable

        Dim sqlString As String = Nothing

        Try

            With connectionStringBuilder
                .Database = _applicationPath & SharedParameter.DatabasePath & SharedParameter.StepmailLogDatabase
                .Password = SharedParameter.StepmailLogPassword
                .Build()
            End With

            sqlString = String.Empty
            If allData Then
                sqlString = String.Format("SELECT 種類,説明,日時,シナリオ,顧客,PC送信,携帯送信 FROM ログ ORDER BY 日時 DESC")
            Else
                ' The column list here fixes the grid's column names, which logDataGridViewRefresh
                ' and logDataGridView_CellFormatting look up by name.
                sqlString = String.Format("SELECT 種類,説明,日時,シナリオ,顧客,PC送信,携帯送信 FROM ログ WHERE 日時>=? AND 日時<=? ORDER BY 日時 DESC")
            End If

            Using connection As New OleDb.OleDbDataAdapter(sqlString, connectionStringBuilder.ConnectionString)
                If Not allData Then
                    ' OLE DB binds ? placeholders by position, not by name, so the start parameter
                    ' has to be added before the end parameter.
                    connection.SelectCommand.Parameters.Add("@startDate", OleDb.OleDbType.Date).Value = startDTPicker.Value.Date
                    connection.SelectCommand.Parameters.Add("@lastDate", OleDb.OleDbType.Date).Value = lastDTPicker.Value.Date.Add(New TimeSpan(23, 59, 59))
                End If
                connection.Fill(dt)
            End Using

            ' dt.Copy() is evaluated before the Finally block disposes dt, so the caller receives
            ' a separate table.
            Return dt.Copy()

        Catch ex As Exception
            Logger.WarnOut("[SendLogRead->Catch]", ex)
            ' The exception is logged and passed on; both callers catch it and show it in a
            ' message box.
            Throw ex
        Finally
            dt.Dispose()
            connectionStringBuilder = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes log rows in the picker range, using the same bounds as SendLogRead, inside a single
    ''' transaction. On any failure it rolls back if the transaction had begun, logs the error and
    ''' rethrows, so a failure surfaces as an exception rather than a False result.
    ''' </summary>
    Protected Function SendLogDelete() As Boolean
        Logger.DebugOut("[SendLogDelete]")

        Dim connectionStringBuilder As New OleDbConnectionStringBuildHelper
        Dim command As OleDb.OleDbCommand = Nothing

        With connectionStringBuilder
            .Database = _applicationPath & SharedParameter.DatabasePath & SharedParameter.StepmailLogDatabase
            .Password = SharedParameter.StepmailLogPassword
            .Build()
        End With

        Using connection As New OleDb.OleDbConnection(connectionStringBuilder.ConnectionString)

            Dim transaction As OleDb.OleDbTransaction = Nothing

            Try

                connection.Open()
                transaction = connection.BeginTransaction()
                command = connection.CreateCommand()

                command.Transaction = transaction
                command.CommandType = CommandType.Text
                ' The placeholders are positional, as in SendLogRead, so the start parameter is
                ' added before the end parameter.
                command.CommandText = "DELETE FROM ログ WHERE 日時>=? AND 日時<=?"
                command.Parameters.Add("@startDate", OleDb.OleDbType.Date).Value = startDTPicker.Value.Date
                command.Parameters.Add("@lastDate", OleDb.OleDbType.Date).Value = lastDTPicker.Value.Date.Add(New TimeSpan(23, 59, 59))
                command.ExecuteNonQuery()
                command.Dispose()

                transaction.Commit()
                Return True

            Catch ex As Exception

                ' The transaction is still Nothing if Open or BeginTransaction threw, and in that
                ' case there is nothing to roll back.
                If transaction IsNot Nothing Then
                    transaction.Rollback()
                End If

                Logger.WarnOut("[SendLogDelete->Catch]", ex)
                Throw ex

            Finally

                If command IsNot Nothing Then
                    command.Dispose()
                End If

            End Try

        End Using

    End Function


    Protected Sub logDataGridViewRefresh(ByRef dt As DataTable)
        Logger.DebugOut("[logDataGridViewRefresh]")

        With logDataGridView

            .DataSource = dt.Copy()
            .RowHeadersWidth = 24

            ' The presence of the "..." column doubles as the marker that the column layout has
            ' already been applied.
            If .Columns("...") Is Nothing Then

                Dim dvic As New DataGridViewImageColumn

                dvic.Name = "..."
                dvic.ValuesAreIcons = False
                dvic.ImageLayout = DataGridViewImageCellLayout.Normal
                dvic.Description = "種類アイコン"
                dvic.Width = 24
                .Columns.Insert(0, dvic)

                .Columns("種類").AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
                .Columns("説明").Width = 200
                .Columns("日時").AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
                .Columns("シナリオ").Width = 120
                .Columns("顧客").Width = 120
                .Columns("PC送信").AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
                .Columns("携帯送信").AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells

            End If

        End With

    End Sub

    ''' <summary>
    ''' The icon column has no data of its own, so its image is chosen from the raw numeric 種類 value
    ''' in the same row, while the 種類 column itself shows a text label in place of the number. Info
    ''' and Complete share the information icon and label. A value that matches no case keeps its
    ''' original e.Value, even though FormattingApplied is still set.
    ''' </summary>
    Private Sub logDataGridView_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles logDataGridView.CellFormatting

        Dim logView As DataGridView = sender

        With logView
            If .Columns(e.ColumnIndex).Name = "..." Then
                ' Reading .Item(...).Value returns the stored number, not the text produced for
                ' the 種類 column, so the CInt conversion still works on rows that have already been
                ' formatted.
                Select Case CInt(.Item("種類", e.RowIndex).Value)
                    Case SendItem.AlertTypes.Info, SendItem.AlertTypes.Complete
                        e.Value = size16ImageList.Images(LISTVIEW_ICON_INFO)
                    Case SendItem.AlertTypes.Warning
                        e.Value = size16ImageList.Images(LISTVIEW_ICON_WARNING)
                    Case SendItem.AlertTypes.Errors
                        e.Value = size16ImageList.Images(LISTVIEW_ICON_ERROR)
                End Select
                e.FormattingApplied = True
            ElseIf .Columns(e.ColumnIndex).Name = "種類" Then
                Select Case CInt(e.Value)
                    Case SendItem.AlertTypes.Info, SendItem.AlertTypes.Complete
                        e.Value = "情報"
                    Case SendItem.AlertTypes.Warning
                        e.Value = "注意"
                    Case SendItem.AlertTypes.Errors
                        e.Value = "エラー"
                End Select
                e.FormattingApplied = True
            End If
        End With

    End Sub

    Private Sub logDataGridView_RowPrePaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPrePaintEventArgs) Handles logDataGridView.RowPrePaint
        ' Removes the focus rectangle from every row that is painted.
        e.PaintParts = e.PaintParts And Not DataGridViewPaintParts.Focus
    End Sub


    Public Delegate Sub DispThreadMessageHandler(ByVal message As String, ByVal color As Color, ByVal icon As String)

    ''' <summary>
    ''' Must run on the UI thread; the main loop reaches it through DispThreadMessageHandler and
    ''' Invoke.
    ''' </summary>
    Protected Sub DispThreadMessage(ByVal message As String, ByVal textColor As Color, ByVal iconKey As String)
        Logger.DebugOut("[DispThreadMessage]")
        informationLabel.Text = message
        informationLabel.ForeColor = textColor
        iconLabel.ImageKey = iconKey
    End Sub

    ''' <summary>
    ''' Clears the send-progress labels and resets the bar to 0. Passing True shows the progress
    ''' group and bar at the start of a send run; the default False hides them, as done at load.
    ''' </summary>
    Protected Sub ResetSendTaskInfo(Optional ByVal flag As Boolean = False)
        Logger.DebugOut("[ResetSendTaskInfo]")
        sendLabel.Text = String.Empty
        tickcountLabel.Text = String.Empty
        sendGroupBox.Visible = flag
        scenarioLabel.Text = String.Empty
        customerLabel.Text = String.Empty
        sendProgressBar.Visible = flag
        sendProgressBar.Value = 0
    End Sub

    Public Delegate Sub AddResultMessageInfoHandler(ByVal item As SendItem)

    ''' <summary>
    ''' Appends one row per completed item, in the column order set by ResetResultMessageInfo: icon,
    ''' level, message, date, scenario with step, customer, PC result, mobile result. Warning and
    ''' Errors get their own icon; any other alert level shows as information.
    ''' </summary>
    Protected Sub AddResultMessageInfo(ByVal item As SendItem)
        Logger.DebugOut("[AddResultMessageInfo]")

        Dim listItem As ListViewItem

        With resultListView

            Dim iconKey As String = String.Empty
            Dim level As String = String.Empty
            Select Case item.AlertLevel
                Case SendItem.AlertTypes.Warning
                    iconKey = LISTVIEW_ICON_WARNING
                    level = "注意"
                Case SendItem.AlertTypes.Errors
                    iconKey = LISTVIEW_ICON_ERROR
                    level = "エラー"
                Case Else
                    iconKey = LISTVIEW_ICON_INFO
                    level = "情報"
            End Select

            listItem = .Items.Add("", iconKey)
            listItem.SubItems.Add(level)
            listItem.SubItems.Add(item.AlertMessage)
            listItem.ToolTipText = item.AlertMessage
            ' The alert date is formatted with the invariant culture, so the column text looks the
            ' same on every machine.
            listItem.SubItems.Add(item.AlertDate.ToString("yyyy/MM/dd HH:mm:ss", Globalization.DateTimeFormatInfo.InvariantInfo))
            listItem.SubItems.Add(String.Format("{0} - ( {1} )", item.ScenarioName, item.StepNo.ToString))
            If Not item.Test Then
                listItem.SubItems.Add(String.Format("( {0} ) {1}", item.CustNo.ToString, item.CustName))
            Else
                listItem.SubItems.Add("テスト送信")
            End If

            ' The PC column shows 成功 when PcSendResult is True. It shows 失敗 when CanPcSend() is
            ' True, or when IsPcTarget() is True and PcSendMatch is False. Otherwise it shows ---.
            ' For example, PcSendResult False, CanPcSend False, IsPcTarget True and PcSendMatch
            ' False gives 失敗.
            If item.PcSendResult Then
                listItem.SubItems.Add("成功")
            ElseIf item.CanPcSend() OrElse (item.IsPcTarget() AndAlso Not item.PcSendMatch) Then
                listItem.SubItems.Add("失敗")
            Else
                listItem.SubItems.Add("---")
            End If

            ' The mobile column follows the same three-way rule as the PC column, using the mobile
            ' members.
            If item.MobileSendResult Then
                listItem.SubItems.Add("成功")
            ElseIf item.CanMobileSend() OrElse (item.IsMobileTarget() AndAlso Not item.MobileSendMatch) Then
                listItem.SubItems.Add("失敗")
            Else
                listItem.SubItems.Add("---")
            End If

            .EnsureVisible(listItem.Index) '表示行にスクロールする効果

        End With

    End Sub

    ''' <summary>
    ''' Rebuilds the eight result columns and clears all rows. It runs at load and at the start of
    ''' each send run, so the list only ever shows the latest run.
    ''' </summary>
    Protected Sub ResetResultMessageInfo()
        Logger.DebugOut("[ResetResultMessageInfo]")

        With resultListView
            .Columns.Clear()
            .Columns.Add("", 24)
            .Columns.Add("種類", 50)
            .Columns.Add("説明", 200)
            .Columns.Add("日時", 120)
            .Columns.Add("シナリオ", 120)
            .Columns.Add("顧客", 120)
            .Columns.Add("PC送信", 60)
            .Columns.Add("携帯送信", 60)
            .Items.Clear()
        End With

    End Sub

    Public Delegate Sub AddErrorMessageInfoHandler(ByVal level As EnumErrorLevel, ByVal message As String, ByVal location As String)

    ''' <summary>
    ''' Appends an error row stamped with the current local time, in the five-column order set by
    ''' ResetErrorMessageInfo. The location argument lands in the 場所 column.
    ''' </summary>
    Protected Sub AddErrorMessageInfo(ByVal level As EnumErrorLevel, ByVal message As String, ByVal errorLocation As String)
        Logger.DebugOut("[AddErrorMessageInfo]")

        Dim listItem As ListViewItem

        With errorListView

            Dim iconKey As String = String.Empty
            Dim iconName As String = String.Empty

            Select Case level
                Case EnumErrorLevel.Warning
                    iconKey = LISTVIEW_ICON_WARNING
                    iconName = "注意"
                Case EnumErrorLevel.Error
                    iconKey = LISTVIEW_ICON_ERROR
                    iconName = "エラー"
                Case Else
                    iconKey = LISTVIEW_ICON_INFO
                    iconName = "情報"
            End Select

            listItem = .Items.Add("", iconKey)
            listItem.SubItems.Add(iconName)
            listItem.SubItems.Add(message)
            listItem.ToolTipText = message
            listItem.SubItems.Add(Date.Now.ToString("yyyy/MM/dd HH:mm:ss", Globalization.DateTimeFormatInfo.InvariantInfo))
            listItem.SubItems.Add(errorLocation)

            .EnsureVisible(listItem.Index) '表示行にスクロールする効果

        End With

        ' Brings the error tab forward only when the first tab is showing; any other tab selection
        ' is left alone.
        If TabControl2.SelectedIndex = 0 Then
            TabControl2.SelectedIndex = 1
        End If

    End Sub

    ''' <summary>
    ''' Sets up the five error columns and clears the rows. It is called only at load, so errors
    ''' build up for the whole session.
    ''' </summary>
    Protected Sub ResetErrorMessageInfo()
        Logger.DebugOut("[ResetErrorMessageInfo]")

        With errorListView
            .Columns.Clear()
            .Columns.Add("", 24)
            .Columns.Add("種類", 50)
            .Columns.Add("説明", 200)
            .Columns.Add("日時", 120)
            .Columns.Add("場所", 120)
            .Items.Clear()
        End With

    End Sub


    ''' <summary>
    ''' The main loop calls this through Me.Invoke inside its wait loops, so the UI thread processes
    ''' pending messages while the background thread waits for child workers.
    ''' </summary>
    Protected Sub ThreadDoEvents()
        Logger.DebugOut("[ThreadDoEvents]")
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Endless polling loop that ends only through cancellation. Each pass sleeps 100 ms, and
    ''' counters turn passes into intervals: loopWait drives a once-a-second status pass, msgWait
    ''' starts the notice reader about every second, lockWait rewrites the lock about every 10
    ''' seconds, and schedWait starts the scheduler every ScheduleInterval seconds. Exceptions are
    ''' caught per pass and reported to the error list and tray balloon, and then the loop goes on.
    ''' </summary>
    Private Sub mainBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mainBackgroundWorker.DoWork
        Logger.DebugOut("[mainBackgroundWorker_DoWork]")

        Dim worker As BackgroundWorker = sender

        Dim loopWait As Integer = 0
        Dim lockWait As Integer = 0
        Dim msgWait As Integer = 0
        Dim schedWait As Integer = 0
        Dim dispMessage As String = String.Empty
        Dim dispIcon As String = String.Empty

        Do While (True)

            Try

                '100ミリ秒スリープ
                System.Threading.Thread.Sleep(100)
                loopWait += 1

                ' The backslash is integer division, so this block runs once loopWait reaches 10,
                ' which is ten 100 ms sleeps. The counter is reset near the end of the pass.
                If loopWait \ 10 >= 1 Then

                    '---------------------------------------------------------------------------
                    'ループが１秒間隔となった場合
                    '---------------------------------------------------------------------------

                    worker.ReportProgress(0, " Thread Loop Start...")

                    ' The searching message is shown only while the loop is neither paused nor
                    ' holding a ready delivery list. For example, during hour 14 both bounds in
                    ' the text read 14, giving 14:00 to 14:59.
                    If Not (_schedulePause OrElse _sendDoReady) Then

                        dispMessage = String.Format("本日 {0}:00 ～ {1}:59 に送信予定のデータ、および過去の未送信データを確認中です...", _
                                                    Date.Now.ToString("HH"), Date.Now.ToString("HH"))
                        dispIcon = STATUS_ICON_SEARCH

                        Dim dispHandler As New DispThreadMessageHandler(AddressOf DispThreadMessage)
                        Me.Invoke(dispHandler, New Object() {dispMessage, Color.Black, dispIcon})

                    End If

                End If

                ' On cancellation, the lock owner first stops the send and schedule workers and
                ' then the lock writer; every instance then stops the notice reader. After that
                ' the loop sets e.Cancel and leaves. This wait is what MainForm_FormClosing is
                ' pumping messages for.
                If worker.CancellationPending Then

                    worker.ReportProgress(0, " Thread Cancellation...")

                    If _lockOwnership Then

                        ' Each pass runs DoEvents on the UI thread through Invoke and asks again
                        ' for cancellation, until both workers report idle. Nothing else in the
                        ' loop runs meanwhile.
                        While scheduleBackgroundWorker.IsBusy OrElse sendBackgroundWorker.IsBusy
                            Me.Invoke(New MethodInvoker(AddressOf ThreadDoEvents))

                            With sendBackgroundWorker
                                If .IsBusy Then
                                    .CancelAsync()
                                End If
                            End With

                            With scheduleBackgroundWorker
                                If .IsBusy Then
                                    .CancelAsync()
                                End If
                            End With

                        End While

                        With lockBackgroundWorker
                            While .IsBusy
                                Me.Invoke(New MethodInvoker(AddressOf ThreadDoEvents))
                                .CancelAsync()
                            End While
                        End With

                    End If

                    With msgBackgroundWorker
                        While .IsBusy
                            Me.Invoke(New MethodInvoker(AddressOf ThreadDoEvents))
                            .CancelAsync()
                        End While
                    End With

                    e.Cancel = True
                    Exit Do

                End If

                ' Parameters are reloaded only while schedule and send are both idle, so a run
                ' never sees SystemParameter change partway through. If either worker is busy, the
                ' flag stays set and the reload is retried on the next 100 ms pass.
                If (_readParameter AndAlso
                    Not scheduleBackgroundWorker.IsBusy AndAlso
                    Not sendBackgroundWorker.IsBusy) Then

                    SystemParameter.Read()
                    _readParameter = False

                    ' The tray icon is reset to the idle image after each parameter reload, and
                    ' the start is announced with an Info balloon, which also turns off any
                    ' flicker.
                    Me.Invoke(New NotifyIconChangeHandler(AddressOf NotifyIconChange), NOTIFY_ICON_IDLE)

                    dispMessage = "ステップメール配信を開始しました"

                    Dim balloonHandler As New NotifyIconShowBalloonHandler(AddressOf NotifyIconShowBalloon)
                    Me.Invoke(balloonHandler, New Object() {dispMessage, ToolTipIcon.Info})

                    dreamLog.FunctionArg02 = dispMessage
                    dreamLog.Write()

                End If

                ' msgWait grows every pass. The notice reader starts once msgWait reaches 10 and
                ' the worker is idle. If the reader is still busy, the counter keeps growing and
                ' the start happens on the first idle pass.
                msgWait += 1

                With msgBackgroundWorker
                    If msgWait \ 10 >= 1 AndAlso Not .IsBusy Then
                        .RunWorkerAsync()
                        msgWait = 0
                    End If
                End With

                '========================================================
                '以下は排他処理
                '========================================================

                If _lockOwnership Then

                    ' Everything from here to the end of this If block runs only in the lock
                    ' owner. While paused, this cancels any schedule or send run and waits for
                    ' both to stop before going on.
                    If _schedulePause Then

                        '配信中断中ならば、スケジュール読込及び配信を停止する
                        While scheduleBackgroundWorker.IsBusy OrElse sendBackgroundWorker.IsBusy
                            Me.Invoke(New MethodInvoker(AddressOf ThreadDoEvents))

                            With sendBackgroundWorker
                                If .IsBusy Then
                                    .CancelAsync()
                                End If
                            End With

                            With scheduleBackgroundWorker
                                If .IsBusy Then
                                    .CancelAsync()
                                End If
                            End With

                        End While

                    End If

                    ' The wait ends only when the send worker is idle. The flag is cleared
                    ' afterwards, so one abort request stops only the run in progress and does not
                    ' block later runs.
                    If _sendAbort Then

                        '配信中断ならば、配信を停止する
                        With sendBackgroundWorker
                            While .IsBusy
                                Me.Invoke(New MethodInvoker(AddressOf ThreadDoEvents))
                                .CancelAsync()
                            End While

                            _sendAbort = False
                        End With

                    End If

                    ' lockWait \ 10 >= 10 means lockWait has reached 100, which is about ten
                    ' seconds of 100 ms passes.
                    lockWait += 1

                    With lockBackgroundWorker
                        If lockWait \ 10 >= 10 AndAlso Not .IsBusy Then
                            .RunWorkerAsync()
                            lockWait = 0
                        End If
                    End With

                    ' With ScheduleInterval set to 30, for example, the scheduler starts once
                    ' schedWait reaches 300, about 30 seconds. The counter is reset even while
                    ' paused, so after a resume the scheduler waits a full interval. An interval
                    ' of 0 or less makes the condition true on every pass in which the scheduler
                    ' is idle.
                    schedWait += 1

                    With scheduleBackgroundWorker

                        If schedWait \ 10 >= SystemParameter.ScheduleInterval AndAlso Not .IsBusy Then

                            If Not _schedulePause Then
                                .RunWorkerAsync()
                            End If

                            schedWait = 0

                        End If

                    End With

                    ' AndAlso short-circuits, so CreateDeliveryList runs only when sending is
                    ' allowed, ready and idle, and the scheduler is not filling the pool. Until
                    ' then, scheduled items stay in _schedulepoolList and are not merged.
                    With sendBackgroundWorker
                        '送信可能データがある場合
                        If Not _schedulePause AndAlso
                            Not _sendAbort AndAlso
                            _sendDoReady AndAlso
                            Not scheduleBackgroundWorker.IsBusy AndAlso
                            Not .IsBusy AndAlso CreateDeliveryList() > 0 Then

                            ' Once the send worker is started, the status changes to the sending
                            ' text. The searching text above stays suppressed because _sendDoReady
                            ' remains True until sendBackgroundWorker_RunWorkerCompleted clears
                            ' it.
                            .RunWorkerAsync()

                            dispMessage = "ステップメールを配信中です..."
                            dispIcon = STATUS_ICON_SEND

                            Dim dispHandler As New DispThreadMessageHandler(AddressOf DispThreadMessage)
                            Me.Invoke(dispHandler, New Object() {dispMessage, Color.Black, dispIcon})

                        End If
                    End With

                End If

                ' This closes the once-a-second pass that opened with the Thread Loop Start
                ' report.
                If loopWait \ 10 >= 1 Then
                    worker.ReportProgress(100, " Thread Loop End...")
                    loopWait = 0
                End If

            Catch ex As Exception
                ' The error is reported through Invoke to the error list and as an Error balloon,
                ' which also starts the tray flicker. The loop then continues with its next pass.
                Logger.WarnOut("[MainForm][mainBackgroundWorker_DoWork->Catch]", ex)

                Dim errorHandler As New AddErrorMessageInfoHandler(AddressOf AddErrorMessageInfo)
                Me.Invoke(errorHandler, New Object() {EnumErrorLevel.Error, _
                                                      ex.Message, _
                                                      "mainBackgroundWorker"})

                dispMessage = "システムエラー" & vbCrLf & _
                                "アイコンをダブルクリックして内容を確認してください"

                Dim balloonHandler As New NotifyIconShowBalloonHandler(AddressOf NotifyIconShowBalloon)
                Me.Invoke(balloonHandler, New Object() {dispMessage, ToolTipIcon.Error})

            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Receives progress text from the main loop, and from the child workers that report through
    ''' mainBackgroundWorker. It runs on the UI thread because the main worker was started from
    ''' MainForm_Load, and it writes to the monitor with a timestamp.
    ''' </summary>
    Private Sub mainBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles mainBackgroundWorker.ProgressChanged
        Logger.DebugOut("[mainBackgroundWorker_ProgressChanged]")
        mainWorkerMonitor(CStr(e.UserState), True) '時間添付
    End Sub

    Private Sub mainBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mainBackgroundWorker.RunWorkerCompleted
        Logger.DebugOut("[mainBackgroundWorker_RunWorkerCompleted]")
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, invoked when an exit notice arrives. It shows an Info balloon, sleeps
    ''' two seconds on the UI thread while the form does not respond, writes the exit entry and
    ''' closes without asking, going through the same FormClosing wait as a user exit.
    ''' </summary>
    Protected Sub ThreadExitRequest()
        Logger.DebugOut("[ThreadExitRequest]")

        Dim dispMessage As String = "＠dreamより終了通知を受け取りました。" & vbCrLf & _
                                    "処理中の場合は終了に時間がかかります。"

        NotifyIconShowBalloon(dispMessage, ToolTipIcon.Info)

        Threading.Thread.Sleep(2000)

        dreamLog.FunctionArg02 = "終了(＠dream終了通知)"
        dreamLog.Write()

        Me.Close()

    End Sub


    ''' <summary>
    ''' Returns the notice text from stepmail_appmsg, or an empty string when there is no notice or
    ''' an exception occurs, which is logged. Release is called whenever Check still reports True,
    ''' whether or not a notice was read.
    ''' </summary>
    Protected Function CheckApplicationMessage() As String
        Logger.DebugOut("[CheckApplicationMessage]")

        Dim notify As String = String.Empty

        Try

            Using checker As New FileChecker(_applicationPath & "stepmail_appmsg", SharedParameter.UniqueName, 60)

                If checker.Check() AndAlso checker.Arraival(Nothing) Then
                    notify = checker.Notify(Nothing)
                End If

                If checker.Check Then
                    checker.Release()
                End If

            End Using

        Catch ex As Exception
            Logger.WarnOut("[MainForm][CheckApplicationMessage->Catch]", ex)
        End Try

        Return notify

    End Function

    ''' <summary>
    ''' Releases any existing module notice and then writes the new one. A failure is only logged,
    ''' so the caller carries on as if the notice was posted.
    ''' </summary>
    Protected Sub PostModuleMessage(ByVal notify As String)
        Logger.DebugOut("[PostModuleMessage]")

        Try

            Using checker As New FileChecker(_applicationPath & "stepmail_modmsg", SharedParameter.UniqueName, 60)
                If checker.Check Then
                    checker.Release()
                End If
                checker.Write(notify)
            End Using

        Catch ex As Exception
            Logger.WarnOut("[MainForm][PostModuleMessage->Catch]", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Called once at load, before the main loop starts, to clear a leftover module notice.
    ''' </summary>
    Protected Sub DeleteModuleMessage()
        Logger.DebugOut("[DeleteModuleMessage]")

        Try

            Using checker As New FileChecker(_applicationPath & "stepmail_modmsg", SharedParameter.UniqueName, 60)
                If checker.Check Then
                    checker.Release()
                End If
            End Using

        Catch ex As Exception
            Logger.WarnOut("[MainForm][DeleteModuleMessage->Catch]", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns early as cancelled if cancellation is already pending. Otherwise it hands the mail
    ''' connection string and _schedulepoolList to StepScheduler, and the value from DoProc becomes
    ''' e.Result. If an exception is caught here, e.Result stays Nothing and the error is reported
    ''' through Invoke.
    ''' </summary>
    Private Sub scheduleBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles scheduleBackgroundWorker.DoWork
        Logger.DebugOut("[scheduleBackgroundWorker_DoWork]")

        Dim worker As BackgroundWorker = sender

        If worker.CancellationPending Then
            e.Cancel = True
            Return
        End If

        Dim dispMessage As String = String.Empty

        Using st As New StepScheduler()
            Try

                With mainBackgroundWorker
                    .ReportProgress(0, " Thread Stepmail Scheduling...")
                End With

                st.ConnectionString = _dreamConnectionStringBuilder.ConnectionString
                st.WorkList = _schedulepoolList
                e.Result = st.DoProc(worker, e)

            Catch ex As Exception
                Logger.WarnOut("[MainForm][scheduleBackgroundWorker_DoWork->Catch]", ex)

                Dim errorHandler As New AddErrorMessageInfoHandler(AddressOf AddErrorMessageInfo)
                Me.Invoke(errorHandler, New Object() {EnumErrorLevel.Error, _
                                                      ex.Message, _
                                                      "scheduleBackgroundWorker"})

                dispMessage = "配信スケジュール監視エラー" & vbCrLf & _
                                "アイコンをダブルクリックして内容を確認してください"

                Dim balloonHandler As New NotifyIconShowBalloonHandler(AddressOf NotifyIconShowBalloon)
                Me.Invoke(balloonHandler, New Object() {dispMessage, ToolTipIcon.Error})

            Finally

            End Try
        End Using

    End Sub

    Private Sub scheduleBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles scheduleBackgroundWorker.ProgressChanged
        Logger.DebugOut("[scheduleBackgroundWorker_ProgressChanged]")
    End Sub

    Private Sub scheduleBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles scheduleBackgroundWorker.RunWorkerCompleted
        ' e.Result is read only in the last branch because RunWorkerCompletedEventArgs.Result
        ' throws when the run was cancelled or failed. A positive count sets _sendDoReady. When
        ' DoWork caught an exception, e.Result is Nothing, CInt turns it into 0, and readiness is
        ' left unchanged.
        Logger.DebugOut("[scheduleBackgroundWorker_RunWorkerCompleted]")

        If e.Cancelled = True Then
        ElseIf e.Error IsNot Nothing Then
        Else
            If CInt(e.Result) > 0 Then
                _sendDoReady = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Merges the schedule pool into the delivery list, skipping items whose key is already found
    ''' in _stepdeliverList, then empties the pool and returns the delivery-list count. The main
    ''' loop calls it only while the scheduler is idle. A count left over from earlier can still
    ''' start a send when the pool is empty. Any exception yields 0, so no send starts.
    ''' </summary>
    Protected Function CreateDeliveryList() As Long

        Logger.DebugOut("[CreateDeliveryList]")

        Try

            Dim item As ScheduleItem

            For Each item In _schedulepoolList
                If Not item.Test Then
                    ' Regular items are keyed by customer list id plus step number; test items are
                    ' keyed by scenario id plus step number.
                    If _stepdeliverList.FindKey(item.CustlistId, item.StepNo) Is Nothing Then
                        '重複チェック
                        _stepdeliverList.Copy(item)
                    End If
                Else
                    If _stepdeliverList.FindTestKey(item.ScenarioId, item.StepNo) Is Nothing Then
                        '重複チェック
                        _stepdeliverList.Copy(item)
                    End If
                End If
            Next item

            ' Rows are removed from the front until none are left, so the same collection object
            ' stays in place for the next scheduler run.
            While _schedulepoolList.Count > 0
                _schedulepoolList.RemoveAt(0)
            End While

            Return _stepdeliverList.Count

        Catch ex As Exception
            Logger.WarnOut("[MainForm][scheduleBackgroundWorker_RunWorkerCompleted->Catch]", ex)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns early as cancelled if cancellation is already pending. Otherwise it wires
    ''' MailSender's events to the MailSender_* marshaling wrappers, hands over both connection
    ''' strings, the startup path and _stepdeliverList, and runs DoProc. The Finally block removes
    ''' every handler so the MailSender instance keeps no references to the form once it is
    ''' disposed.
    ''' </summary>
    Private Sub sendBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles sendBackgroundWorker.DoWork
        Logger.DebugOut("[sendBackgroundWorker_DoWork]")

        Dim worker As BackgroundWorker = sender

        If worker.CancellationPending Then
            e.Cancel = True
            Return
        End If

        Dim dispMessage As String = String.Empty

        Using mp As New MailSender()
            Try

                With mainBackgroundWorker
                    .ReportProgress(0, " Thread Stepmail Mailing...")
                End With

                ' Cleared before the run, so that SendProcessCompleted only reacts to alerts
                ' raised during this run.
                _sendAlert = False

                AddHandler mp.ProcessBegin, AddressOf MailSender_ProcessBegin
                AddHandler mp.ProcessCompleted, AddressOf MailSender_ProcessCompleted
                AddHandler mp.ProcessAlert, AddressOf MailSender_ProcessAlert

                AddHandler mp.SendmailStart, AddressOf MailSender_SendmailStart
                AddHandler mp.Sendmailing, AddressOf MailSender_Sendmailing
                AddHandler mp.SendmailCompleted, AddressOf MailSender_SendmailCompleted

                mp.DreamConnectionString = _dreamConnectionStringBuilder.ConnectionString
                mp.MailConnectionString = _mailConnectionStringBuilder.ConnectionString
                mp.ApplicationPath = _applicationPath
                mp.WorkList = _stepdeliverList

                e.Result = mp.DoProc(worker, e)

            Catch ex As Exception
                Logger.WarnOut("[MainForm][sendmailBackgroundWorker_DoWork->Catch]", ex)

                Dim errorHandler As New AddErrorMessageInfoHandler(AddressOf AddErrorMessageInfo)
                Me.Invoke(errorHandler, New Object() {EnumErrorLevel.Error, _
                                                      ex.Message, _
                                                      "sendBackgroundWorker"})

                dispMessage = "ステップメール送信エラー" & vbCrLf & _
                                "アイコンをダブルクリックして内容を確認してください"

                Dim balloonHandler As New NotifyIconShowBalloonHandler(AddressOf NotifyIconShowBalloon)
                Me.Invoke(balloonHandler, New Object() {dispMessage, ToolTipIcon.Error})

            Finally
                RemoveHandler mp.ProcessBegin, AddressOf MailSender_ProcessBegin
                RemoveHandler mp.ProcessCompleted, AddressOf MailSender_ProcessCompleted
                RemoveHandler mp.ProcessAlert, AddressOf MailSender_ProcessAlert

                RemoveHandler mp.SendmailStart, AddressOf MailSender_SendmailStart
                RemoveHandler mp.Sendmailing, AddressOf MailSender_Sendmailing
                RemoveHandler mp.SendmailCompleted, AddressOf MailSender_SendmailCompleted
            End Try
        End Using

    End Sub

    Private Sub sendBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles sendBackgroundWorker.ProgressChanged
        Logger.DebugOut("[sendBackgroundWorker_ProgressChanged]")
    End Sub

    Private Sub sendBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles sendBackgroundWorker.RunWorkerCompleted
        ' The empty branches change nothing. Whatever the outcome, a refresh notice is posted and
        ' _sendDoReady is cleared, so the next send run needs the scheduler to report items again.
        Logger.DebugOut("[sendBackgroundWorker_RunWorkerCompleted]")

        If e.Cancelled = True Then
        ElseIf e.Error IsNot Nothing Then
        ElseIf CBool(e.Result) Then
        Else
            If CBool(e.Result) Then
            End If
        End If

        With mainBackgroundWorker
            .ReportProgress(0, " Thread Notice Writing...")
        End With

        PostModuleMessage(MOD_NOTICE_REFRESH)
        _sendDoReady = False

    End Sub

    Public Delegate Sub SendProcessBeginHandler()

    ''' <summary>
    ''' Runs on the UI thread at the start of a send run. It shows the do-not-shut-down balloon,
    ''' reveals the abort controls and progress group, and clears the previous run's results.
    ''' </summary>
    Protected Sub SendProcessBegin()

        Logger.DebugOut("[SendProcessBegin]")

        Dim iconMessage As String = "ステップメール送信開始" & vbCrLf & _
                                      "PCの電源をOFFにしたり、ログオフしないでください"
        NotifyIconShowBalloon(iconMessage, ToolTipIcon.Info)

        EnableAbort()
        ResetSendTaskInfo(True)
        ResetResultMessageInfo()

    End Sub

    Public Delegate Sub SendProcessCompletedHandler(ByVal total As Long, ByVal success As Long, ByVal fail As Long)

    ''' <summary>
    ''' The finished balloon is skipped when an alert was raised during the run, so the Warning
    ''' balloon and flicker from SendProcessAlert stay in place. The abort controls are hidden in
    ''' every case.
    ''' </summary>
    Protected Sub SendProcessCompleted(ByVal total As Long, ByVal success As Long, ByVal fail As Long)

        Logger.DebugOut("[SendProcessCompleted]")

        If Not _sendAlert Then
            Dim iconMessage As String = "ステップメール送信終了"
            NotifyIconShowBalloon(iconMessage, ToolTipIcon.Info)
        End If

        DisableAbort()

    End Sub

    Public Delegate Sub SendProcessAlertHandler(ByVal message As String)

    ''' <summary>
    ''' Sets _sendAlert and shows a Warning balloon, which starts the tray flicker. The message
    ''' passed in goes only to the log, not to the balloon.
    ''' </summary>
    Protected Sub SendProcessAlert(ByVal message As String)

        Logger.DebugOut("[SendProcessAlert]")

        _sendAlert = True

        Dim iconMessage As String = "ステップメール送信エラー" & vbCrLf & _
                                    "アイコンをダブルクリックして内容を確認してください"
        NotifyIconShowBalloon(iconMessage, ToolTipIcon.Warning)

        Logger.WarnOut("[MainForm][SendProcessAlert->Catch]" & message)

    End Sub

    Public Delegate Sub SendmailStartHandler(ByVal item As SendItem)

    ''' <summary>
    ''' Shows the scenario and step of the item being sent; test items show a fixed test label
    ''' instead of a customer.
    ''' </summary>
    Protected Sub SendmailStart(ByVal item As SendItem)

        Logger.DebugOut("[SendmailStart]")

        scenarioLabel.Text = String.Format("{0} - ( {1} )", item.ScenarioName, item.StepNo.ToString)
        If Not item.Test Then
            customerLabel.Text = String.Format("( {0} ) {1}", item.CustNo.ToString, item.CustName)
        Else
            customerLabel.Text = "テスト送信"
        End If

    End Sub

    Public Delegate Sub SendmailingHandler(ByVal item As SendItem, ByVal percentage As Integer, ByVal total As Long, ByVal count As Long, ByVal totaltime As Long)

    ''' <summary>
    ''' Updates the labels and bar only while _sendDoReady is True. The elapsed and projected times
    ''' are both passed through Converter.ToUnitTime, so they share totaltime's unit.
    ''' </summary>
    Protected Sub Sendmailing(ByVal item As SendItem, ByVal percentage As Integer, ByVal total As Long, ByVal count As Long, ByVal totaltime As Long)

        Logger.DebugOut("[Sendmailing]")

        If _sendDoReady Then
            sendLabel.Text = String.Format("ステップメールを送信中です... {0} % ( {1} 件中 {2} 件 完了しました )", percentage, total, count)
            sendProgressBar.Value = percentage
            Dim elapsedTime As String = Converter.ToUnitTime(totaltime)
            Dim complateTime As String = Converter.ToUnitTime(CLng(GetProjectionCompleteTime(total, count, totaltime)))
            tickcountLabel.Text = String.Format("経過時間 {0}　　予測終了時間 {1}", elapsedTime, complateTime)
        End If

    End Sub

    Public Delegate Sub SendmailCompletedHandler(ByVal item As SendItem, ByVal total As Long, ByVal success As Long, ByVal fail As Long)

    Protected Sub SendmailCompleted(ByVal item As SendItem, ByVal total As Long, ByVal success As Long, ByVal fail As Long)

        Logger.DebugOut("[SendmailCompleted]")

        sendLabel.Text = String.Format("ステップメールの送信を完了... 送信数 {0} 件 ( 成功 {1} 件 失敗 {2} 件 )", total, success, fail)

        AddResultMessageInfo(item)

    End Sub

    ''' <summary>
    ''' Projects the remaining time as the average time per finished item multiplied by the items
    ''' left. For example, total 50, count 10 and totaltime 20000 give an average of 2000 and a
    ''' result of 2000 × 40 = 80000, in the same unit as totaltime.
    ''' </summary>
    Protected Function GetProjectionCompleteTime(ByVal totalcount As Long, ByVal count As Long, ByVal totaltime As Long) As Double

        Logger.DebugOut("[GetProjectionCompleteTime]")

        Dim avg As Double = totaltime / count
        Return avg * (totalcount - count)

    End Function

    ''' <summary>
    ''' MailSender raises its events on the send worker's thread. Each MailSender_* wrapper uses a
    ''' synchronous Invoke to run the UI method on the form's thread, and calls it directly when it
    ''' is already on that thread.
    ''' </summary>
    Protected Sub MailSender_ProcessBegin(ByVal sender As Object, ByVal e As EventArgs)

        Logger.DebugOut("[MailSender_ProcessBegin]")

        If Me.InvokeRequired Then
            Me.Invoke(New SendProcessBeginHandler(AddressOf SendProcessBegin))
        Else
            SendProcessBegin()
        End If

    End Sub

    ''' <summary>
    ''' The three counts are boxed into the Invoke argument array in the order
    ''' SendProcessCompletedHandler declares them.
    ''' </summary>
    Protected Sub MailSender_ProcessCompleted(ByVal sender As Object, ByVal e As EventArgs, ByVal total As Long, ByVal success As Long, ByVal fail As Long)

        Logger.DebugOut("[MailSender_ProcessCompleted]")

        If Me.InvokeRequired Then
            Me.Invoke(New SendProcessCompletedHandler(AddressOf SendProcessCompleted), New Object() {total, success, fail})
        Else
            SendProcessCompleted(total, success, fail)
        End If

    End Sub

    Protected Sub MailSender_ProcessAlert(ByVal sender As Object, ByVal e As EventArgs, ByVal message As String)

        Logger.DebugOut("[MailSender_ProcessAlert]")

        If Me.InvokeRequired Then
            Me.Invoke(New SendProcessAlertHandler(AddressOf SendProcessAlert), New Object() {message})
        Else
            SendProcessAlert(message)
        End If

    End Sub

    Protected Sub MailSender_SendmailStart(ByVal sender As Object, ByVal e As EventArgs, ByVal item As SendItem)

        Logger.DebugOut("[MailSender_SendmailStart]")

        If Me.InvokeRequired Then
            Me.Invoke(New SendmailStartHandler(AddressOf SendmailStart), New Object() {item})
        Else
            SendmailStart(item)
        End If

    End Sub

    ''' <summary>
    ''' The five arguments are passed positionally to SendmailingHandler, so their order here has to
    ''' match that delegate's signature.
    ''' </summary>
    Protected Sub MailSender_Sendmailing(ByVal sender As Object, ByVal e As EventArgs, ByVal item As SendItem, ByVal percentage As Integer, ByVal totalcount As Long, ByVal count As Long, ByVal totaltime As Long)

        Logger.DebugOut("[MailSender_Sendmailing]")

        If Me.InvokeRequired Then
            Me.Invoke(New SendmailingHandler(AddressOf Sendmailing), New Object() {item, percentage, totalcount, count, totaltime})
        Else
            Sendmailing(item, percentage, totalcount, count, totaltime)
        End If

    End Sub

    Protected Sub MailSender_SendmailCompleted(ByVal sender As Object, ByVal e As EventArgs, ByVal item As SendItem, ByVal totalcount As Long, ByVal successcount As Long, ByVal failcount As Long)

        Logger.DebugOut("[MailSender_SendmailCompleted]")

        If Me.InvokeRequired Then
            Me.Invoke(New SendmailCompletedHandler(AddressOf SendmailCompleted), New Object() {item, totalcount, successcount, failcount})
        Else
            SendmailCompleted(item, totalcount, successcount, failcount)
        End If

    End Sub

    ''' <summary>
    ''' Runs about every ten seconds, and only in the lock owner. It rewrites the lock file through
    ''' StepLocker.Write with an empty payload. The Result it stores is not read by the completion
    ''' handler.
    ''' </summary>
    Private Sub lockBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles lockBackgroundWorker.DoWork
        Logger.DebugOut("[lockBackgroundWorker_DoWork]")

        Dim worker As BackgroundWorker = sender

        If worker.CancellationPending Then
            e.Cancel = True
            Return
        End If

        With mainBackgroundWorker
            .ReportProgress(0, " Thread Stepmail Lockfile Writing...")
        End With
        e.Result = StepLocker.Write("")

    End Sub

    Private Sub lockBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles lockBackgroundWorker.ProgressChanged
        Logger.DebugOut("[lockBackgroundWorker_ProgressChanged]")
    End Sub

    Private Sub lockBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles lockBackgroundWorker.RunWorkerCompleted
        Logger.DebugOut("[lockBackgroundWorker_RunWorkerCompleted]")
    End Sub

    ''' <summary>
    ''' Reads a pending application notice. The text, or an empty string, is passed to
    ''' msgBackgroundWorker_RunWorkerCompleted through e.Result.
    ''' </summary>
    Private Sub msgBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles msgBackgroundWorker.DoWork
        Logger.DebugOut("[msgBackgroundWorker_DoWork]")

        Dim worker As BackgroundWorker = sender

        If worker.CancellationPending Then
            e.Cancel = True
            Return
        End If

        With mainBackgroundWorker
            .ReportProgress(0, " Thread Message Checking...")
        End With

        e.Result = CheckApplicationMessage()

    End Sub

    Private Sub msgBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles msgBackgroundWorker.ProgressChanged
        Logger.DebugOut("[msgBackgroundWorker_ProgressChanged]")
    End Sub

    Private Sub msgBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles msgBackgroundWorker.RunWorkerCompleted
        Logger.DebugOut("[msgBackgroundWorker_RunWorkerCompleted]")

        ' Dispatches the notice text. This worker is started from the main loop's background
        ' thread, so all UI work here goes through Me.Invoke. Pause and start requests call the
        ' toggle only when the current state differs, since every call flips it. Unknown or empty
        ' text does nothing.
        If CStr(e.Result) <> String.Empty Then
            Logger.DebugOut(CStr(e.Result))
        End If

        With mainBackgroundWorker
            Select Case CStr(e.Result)
                Case APP_NOTICE_EXIT_REQUEST
                    Me.Invoke(New MethodInvoker(AddressOf ThreadExitRequest))
                Case APP_NOTICE_REFRESH_PARAM_REQUEST
                    ' The main loop picks this flag up and reloads the parameters at the first
                    ' pass in which the schedule and send workers are both idle.
                    _readParameter = True
                Case APP_NOTICE_PROCESS_PAUSE_REQUEST
                    If Not _schedulePause Then
                        Me.Invoke(New EventHandler(AddressOf pauseToolStripMenuItem_Click), New Object() {Nothing, New System.EventArgs})
                    End If
                Case APP_NOTICE_PROCESS_START_REQUEST
                    If _schedulePause Then
                        Me.Invoke(New EventHandler(AddressOf pauseToolStripMenuItem_Click), New Object() {Nothing, New System.EventArgs})
                    End If
                Case Else
            End Select
        End With

    End Sub

End Class
