' Runs one batch of scheduled step mail from a BackgroundWorker: DoProc drains the WorkList of
' schedule items and turns each into a SendItem, reading the main and mail databases and
' per-division INI files. It then sends each item on its PC and mobile channels through a SendMail
' opened with the item's mail account. After a send, DoDataUpdate stores the message as an .eml
' file with a mail-folder row and moves the customer's schedule row to delivery history, shifting
' later steps and closing the list once no rows remain. Company, account and send lists are cached
' in fields for one DoProc call. A shared FixedKeyConverter is filled with company and then
' customer values before each template is expanded. Callers set both connection strings,
' ApplicationPath and WorkList before DoProc, and get progress, alerts and totals back through
' events.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports RL3.Utilities
Imports Dart.PowerTCP.SecureMail

''' <summary>
''' Callers run DoProc from a DoWork handler. It casts its sender to BackgroundWorker, so any other
''' sender fails the cast. Because all batch state lives in fields, one instance runs one DoProc at
''' a time.
''' </summary>
Public Class MailSender
    Implements IDisposable
    '
    '　メールの送信を行います
    '　同時送信は１になるはず
    '--------------------------------------------------------------------
    '************************
    'Disposeフラグ
    Private disposedValue As Boolean        'IDisposeingvalue
    ''' <summary>
    ''' Only records the disposed flag; nothing is released here, since the lists and the converter
    ''' are disposed at the end of each DoProc instead.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    'このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Chooses which fields of a SendItem the channel code reads: Pc uses the Pc* address, subject,
    ''' body and GUID, Mobile the Mobile* ones.
    ''' </summary>
    Public Enum EnumSendType
        Pc = 0
        Mobile
    End Enum

    ''' <summary>
    ''' Raised once per DoProc after the first cancellation check. Like every event here, it fires
    ''' on the BackgroundWorker's thread, not the thread that started the worker.
    ''' </summary>
    Public Event ProcessBegin(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Carries readable alert text. Every place that raises it also sets AlertLevel, AlertMessage
    ''' and AlertDate on the affected item, so the log database gets the same text.
    ''' </summary>
    Public Event ProcessAlert(ByVal sender As Object, ByVal e As EventArgs, ByVal message As String)
    ''' <summary>
    ''' Raised from DoProc's Finally block, so it also fires after a cancel or an exception. Its
    ''' total argument receives the count of items processed, not the size of the send list.
    ''' </summary>
    Public Event ProcessCompleted(ByVal sender As Object, ByVal e As EventArgs, ByVal total As Long, ByVal success As Long, ByVal fail As Long)

    '送信処理の追加
    Public Event SendmailStart(ByVal sender As Object, ByVal e As EventArgs, ByVal item As SendItem)
    ''' <summary>
    ''' percentage is count divided by total times 100, converted to Integer. totaltime is the
    ''' milliseconds since the batch stopwatch started.
    ''' </summary>
    Public Event Sendmailing(ByVal sender As Object, ByVal e As EventArgs, ByVal item As SendItem, ByVal percentage As Integer, ByVal total As Long, ByVal count As Long, ByVal totaltime As Long)
    ''' <summary>
    ''' success and fail are running totals up to and including this item.
    ''' </summary>
    Public Event SendmailCompleted(ByVal sender As Object, ByVal e As EventArgs, ByVal item As SendItem, ByVal total As Long, ByVal success As Long, ByVal fail As Long)

    ''' <summary>
    ''' _worker and _event are captured at the start of DoProc so that every cancellation check can
    ''' set the DoWork Cancel flag.
    ''' </summary>
    Protected _worker As BackgroundWorker = Nothing
    Protected _event As System.ComponentModel.DoWorkEventArgs = Nothing
    ''' <summary>
    ''' Per-batch caches, created when still Nothing at the start of DoProc and disposed in its
    ''' Finally block. DoListCreate fills them and the send loop reads _sendList.
    ''' </summary>
    Protected _sendList As SendCollection = Nothing
    Protected _mailAccountList As MailAccountCollection = Nothing
    Protected _companyList As CompanyCollection = Nothing
    ''' <summary>
    ''' Shared template state: DoListCreate sets the connection and company fields, then GetSendItem
    ''' or GetTestItem sets the customer fields just before ReplaceKey. The order of those calls
    ''' decides which values appear in the expanded text.
    ''' </summary>
    Protected _fixedkey As FixedKeyConverter = Nothing
    ''' <summary>
    ''' Main database: schedule, scenario step, customer master, test-send and delivery-history
    ''' tables are read and written through this string.
    ''' </summary>
    Protected _dreamConnectionString As String = String.Empty
    ''' <summary>
    ''' Mail database: the account master and the per-division mail folder tables.
    ''' </summary>
    Protected _mailConnectionString As String = String.Empty
    ''' <summary>
    ''' Queue of schedule items. DoProc consumes it from the head and empties it once list building
    ''' has begun, whether that phase completes, is cancelled or fails.
    ''' </summary>
    Protected _workList As ScheduleCollection = Nothing
    Protected _databasefilePath As String = String.Empty
    Protected _systemfilePath As String = String.Empty
    ''' <summary>
    ''' Any %num% token in this path is kept here and replaced with the division suffix in
    ''' MailStore, once per stored message.
    ''' </summary>
    Protected _storefilePath As String = String.Empty

    Public WriteOnly Property DreamConnectionString() As String
        Set(ByVal value As String)
            _dreamConnectionString = value
        End Set
    End Property

    Public WriteOnly Property MailConnectionString() As String
        Set(ByVal value As String)
            _mailConnectionString = value
        End Set
    End Property

    Public Property WorkList() As ScheduleCollection
        Get
            Return _workList
        End Get
        Set(ByVal Value As ScheduleCollection)
            _workList = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain string concatenation: no separator is inserted between the value and each
    ''' SharedParameter sub-path.
    ''' </summary>
    Public WriteOnly Property ApplicationPath() As String
        Set(ByVal Value As String)
            _databasefilePath = Value & SharedParameter.DatabasePath
            _systemfilePath = Value & SharedParameter.SystemPath
            _storefilePath = value & SharedParameter.SendedmailPath
        End Set
    End Property

    '送信リスト作成処理
    Public Function DoProc(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) As Boolean
        ' Returns True when every send-list item was processed. On a cancel it returns False with
        ' e.Cancel set, and it logs and rethrows any other exception. Phase one builds _sendList
        ' from WorkList over two shared connections; phase two sends item by item, checking for a
        ' cancel before and after each one.
        Logger.DebugOut("[MailSender][DoProc]")
        _worker = CType(sender, BackgroundWorker)
        _event = e

        'パラメータ
        Dim strInfoMsg As String = String.Empty
        Dim lngWorkCount As Long = 0
        Dim strAlertMessage As String
        Dim lngTotal, lngSuccess, lngFail As Long
        Dim lngSendCount As Long
        Dim swTotal As Stopwatch
        Dim swWork As Stopwatch
        Dim swSend As Stopwatch
        Dim swUpdate As Stopwatch

        lngTotal = 0
        lngSendCount = 0
        lngSuccess = 0
        lngFail = 0
        strAlertMessage = String.Empty
        swTotal = New Stopwatch()
        swWork = New Stopwatch()
        swSend = New Stopwatch()
        swUpdate = New Stopwatch()

        ' The outer Try also covers the early cancel below. Its Finally still writes the logs and
        ' raises ProcessCompleted, with zero counts in that case.
        Try
            'キャンセルされていないか？
            If _worker.CancellationPending Then
                _event.Cancel = True
                Return False
            End If

            '処理開始
            RaiseEvent ProcessBegin(Me, New EventArgs())

            Logger.DebugOut("[MailSender][DoProc]WorkList.Count=" & _workList.Count.ToString())
            Threading.Thread.Sleep(500)

            'ストップウォッチ準備
            swTotal.Reset()
            swTotal.Start()

            'リスト準備
            If _sendList Is Nothing Then                            '送信リスト準備
                _sendList = New SendCollection()
            End If

            If _companyList Is Nothing Then                         '自社の情報リスト
                _companyList = New CompanyCollection()
            End If

            If _mailAccountList Is Nothing Then                     'アカウントの情報リスト
                _mailAccountList = New MailAccountCollection()
            End If

            If _fixedkey Is Nothing Then                              '固定キー変換クラス
                _fixedkey = New FixedKeyConverter()
            End If

            'リストの作成が必要？
            Dim conn1 As System.Data.OleDb.OleDbConnection = Nothing
            Dim conn2 As System.Data.OleDb.OleDbConnection = Nothing

            ' Both connections stay open for the whole list phase, so DoListCreate reuses them for
            ' every schedule item instead of opening its own.
            Try
                '基データベースへ接続する
                conn1 = New OleDb.OleDbConnection(_dreamConnectionString)
                conn2 = New OleDb.OleDbConnection(_mailConnectionString)
                conn1.Open()
                conn2.Open()               'データベースへ接続

                swWork.Reset()
                swWork.Start()

                ' The head item is removed only after DoListCreate returns. On a cancel or
                ' exception, the Finally block below discards the remaining items.
                While _workList.Count > 0
                    Dim item As ScheduleItem = _workList.Item(0)
                    If _worker.CancellationPending Then
                        _event.Cancel = True
                        Return False
                    End If

                    DoListCreate(item, conn1, conn2)

                    _workList.RemoveAt(0)
                End While

                swWork.Stop()
                Logger.DebugOut("[MailSender][DoProc]SendList=" & swWork.ElapsedMilliseconds.ToString() & " ミリ秒")
            Catch ex As Exception
                Logger.WarnOut("[MailSender][DoProc.2->Catch]", ex)
                Throw ex
            Finally
                ' Emptying the queue here means a later DoProc call starts with only the items the
                ' caller adds afterwards.
                While _workList.Count > 0
                    _workList.RemoveAt(0)
                End While
                If conn1 IsNot Nothing Then
                    If conn1.State = ConnectionState.Open Then
                        conn1.Close()
                    End If
                    conn1.Dispose()
                End If
                If conn2 IsNot Nothing Then
                    If conn2.State = ConnectionState.Open Then
                        conn2.Close()
                    End If
                    conn2.Dispose()
                End If
            End Try

            ' lngTotal is fixed before sending and serves as the percentage denominator; the items
            ' actually processed are counted separately in lngSendCount.
            lngTotal = _sendList.Count                          '送信対象数
            Logger.DebugOut("[MailSender][DoProc]SendList.Count=" & _sendList.Count.ToString())

            'リストからメール送信を実行する
            For Each item As SendItem In _sendList
                'アイテム初期化
                Dim pcmsg As Dart.PowerTCP.SecureMail.MessageStream = Nothing
                Dim mobilemsg As Dart.PowerTCP.SecureMail.MessageStream = Nothing
                Dim blnResult As Boolean = False
                'キャンセルされていないか？
                If _worker.CancellationPending Then
                    _event.Cancel = True
                    Return False
                End If

                '送信開始
                RaiseEvent SendmailStart(Me, New EventArgs(), item)

                Try
                    swSend.Reset()
                    swSend.Start()

                    lngWorkCount = lngWorkCount + 1
                    ' Floating division followed by an Integer conversion, which rounds half to
                    ' even. Item 1 of 8 gives 12.5 and reports 12; item 3 of 8 gives 37.5 and
                    ' reports 38. lngTotal is at least 1 here, because the loop body runs only for
                    ' existing items.
                    Dim intPercentage As Integer = CType((lngWorkCount / lngTotal * 100), Integer)
                    '送信中
                    RaiseEvent Sendmailing(Me, New EventArgs(), item, intPercentage, lngTotal, lngWorkCount, swTotal.ElapsedMilliseconds)
                    ' An item whose account row was not found carries MailAccount Nothing and is
                    ' never sent; it gets an Error alert instead.
                    If item.MailAccount IsNot Nothing Then
                        blnResult = DoSendStepmail(item, pcmsg, mobilemsg)
                        swSend.Stop()
                        Logger.DebugOut("[MailSender][DoProc]SendStepmail=" & swSend.ElapsedMilliseconds.ToString() & " ミリ秒")

                        swUpdate.Reset()
                        swUpdate.Start()
                        ' blnResult is overwritten by the update result. An item counts as a
                        ' success only when DoDataUpdate returns True: either at least one channel
                        ' sent and both commits completed, or it is a test item whose test row was
                        ' deleted.
                        blnResult = DoDataUpdate(item, pcmsg, mobilemsg)
                        swUpdate.Stop()
                        Logger.DebugOut("[MailSender][DoProc]DataUpdate=" & swUpdate.ElapsedMilliseconds.ToString() & " ミリ秒")
                    Else
                        strAlertMessage = "シナリオ名： " & item.ScenarioName & " のメールアカウントが設定されていません。"
                        '送信警告
                        RaiseEvent ProcessAlert(Me, New EventArgs(), strAlertMessage)

                        Logger.InfoOut("[MailSender][DoProc]" & strAlertMessage)
                        '送信警告状態を設定する
                        item.AlertLevel = SendItem.EnumSendAlertLevel.Error						'連絡不要
                        item.AlertMessage = strAlertMessage
                        item.AlertDate = Date.Now
                        'テスト送信の削除を行う
                        If item.Test Then
                            ' A test item without an account still removes its test-send row. This
                            ' uses a connection of its own and runs with no transaction.
                            Dim conn3 As OleDbConnection = New OleDbConnection(_dreamConnectionString)
                            Try
                                conn3.Open()
                                SendTestDelete(item, conn3)
                            Finally
                                If Not conn3 Is Nothing Then
                                    conn3.Dispose()
                                End If
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    '警告用イベントを呼び出す
                    RaiseEvent ProcessAlert(Me, New EventArgs(), ex.Message)

                    ' Per-item exceptions are absorbed here: the item is marked Error, counted as
                    ' a failure, and the loop moves on to the next item.
                    Logger.WarnOut("[MailSender][DoProc.3->Catch]", ex)
                    '送信警告状態を設定する
                    item.AlertLevel = SendItem.EnumSendAlertLevel.Error						'連絡不要
                    item.AlertMessage = ex.Message
                    item.AlertDate = Date.Now
                Finally
                    ' The streams were created inside DoSendStepmail through ByRef parameters and
                    ' then stored by DoDataUpdate. They are closed only here, after both calls.
                    If Not pcmsg Is Nothing Then
                        pcmsg.Close()
                    End If
                    If Not mobilemsg Is Nothing Then
                        mobilemsg.Close()
                    End If
                End Try
                lngSendCount = lngSendCount + 1
                ' Success and failure follow blnResult alone, independent of the alert level set
                ' on the item.
                If blnResult Then
                    lngSuccess = lngSuccess + 1
                Else
                    lngFail = lngFail + 1
                End If
                '送信中のアラートレベルが設定されていない場合成功として登録
                If item.AlertLevel = SendItem.EnumSendAlertLevel.Nothing Then
                    ' Any item that finished without an alert being set is logged as Info with the
                    ' success text.
                    item.AlertLevel = SendItem.EnumSendAlertLevel.Info
                    item.AlertMessage = "送信に成功しました。"
                    item.AlertDate = Date.Now
                End If

                'メール送信結果の確認
                RaiseEvent SendmailCompleted(Me, New EventArgs(), item, lngTotal, lngSuccess, lngFail)

                'キャンセルされていないか？
                If _worker.CancellationPending Then
                    _event.Cancel = True
                    Return False
                End If

                '次の送信を行う際に同じ相手に送信する場合の待機（最終は不要）
                If item.CanPcSend OrElse item.CanMobileSend Then
                    '送信の場合
                    Dim lngDelayPeriod As Long = SystemParameter.SendInterval * 1000
                    ' The wait is the configured interval minus the time the last data update
                    ' took. With SendInterval 3 and an update of 400 ms, the thread sleeps 2600
                    ' ms; an update of 3000 ms or more skips the wait.
                    Dim nextSleep As Integer = CInt(lngDelayPeriod - swUpdate.ElapsedMilliseconds)
                    If nextSleep > 0 Then
                        Threading.Thread.Sleep(nextSleep)
                        Logger.DebugOut("[MailSender][DoProc]Sleep=" & nextSleep.ToString() & " ミリ秒")
                    End If

                End If
            Next
            Return True
        Catch ex As Exception
            Logger.WarnOut("[MailSender][DoProc->Catch]", ex)
            Throw ex
        Finally
            'ログに登録
            If _sendList IsNot Nothing Then SendLogWrite(_sendList)

            'データベースログの登録
            dreamLog.FunctionArg02 = String.Format("送信数 {0} 件 ( 成功 {1} 件 失敗 {2} 件 )", lngSendCount, lngSuccess, lngFail)
            ' The summary text set just above carries the processed, success and fail counts of
            ' this run.
            dreamLog.Write()

            'ストップウォッチの停止
            swTotal.Stop()
            Logger.DebugOut("[MailSender][DoProc]Total=" & swTotal.ElapsedMilliseconds.ToString() & " ミリ秒")


            '処理終了
            RaiseEvent ProcessCompleted(Me, New EventArgs(), lngSendCount, lngSuccess, lngFail)


            ' A cancel before the first list was made leaves these Nothing.
            If _fixedkey IsNot Nothing Then _fixedkey.Dispose()
            If _companyList IsNot Nothing Then _companyList.Dispose()
            If _mailAccountList IsNot Nothing Then _mailAccountList.Dispose()
            If _sendList IsNot Nothing Then _sendList.Dispose()
        End Try
    End Function

    'スケジュールアイテムから送信アイテムを作成する
    Protected Function DoListCreate(ByRef item As ScheduleItem, ByRef dreamconn As OleDbConnection, ByRef mailconn As OleDbConnection) As Boolean
        ' Builds at most one SendItem from a schedule item and appends it to _sendList. Company
        ' and account are looked up in the caches first, then at their source. Returns True or
        ' rethrows; when no customer or step row matches, nothing is added.
        Logger.DebugOut("[MailSender][DoListCreate]")
        Dim blnResult As Boolean = True
        Dim sw As New Stopwatch()

        Try
            sw.Reset()
            sw.Start()
            'アイテムに必要な情報を作る
            Dim strDiv As String = String.Empty

            ' A division of 0 or less maps to an empty suffix, so unnumbered file and table names
            ' are used. Division 2 maps to "2".
            If item.DivisionNo > 0 Then
                strDiv = (item.DivisionNo).ToString()
            End If

            ' The company cache is keyed by DivisionNo alone, so all schedule items of one
            ' division share one CompanyItem.
            Dim companyitem As CompanyItem = _companyList.FindKey(item.DivisionNo)
            If companyitem Is Nothing Then
                companyitem = GetCompanyItem(strDiv)
                If Not companyitem Is Nothing Then
                    _companyList.Add(companyitem)
                End If
            End If


            ' The account cache is keyed by account number and division, as the account table is.
            Dim accountitem As MailAccountItem = _mailAccountList.FindKey(item.AccountNo, item.DivisionNo)
            ' The account cache key is account number plus division. A missing account is not an
            ' error here: the SendItem is built with MailAccount Nothing, and DoProc raises the
            ' alert later.
            If accountitem Is Nothing Then
                accountitem = GetMailAccountItem(item.AccountNo, item.DivisionNo, mailconn)
                If Not accountitem Is Nothing Then
                    _mailAccountList.Add(accountitem)
                End If
            End If

            If blnResult Then
                ' The connection and company values must be in the converter before GetSendItem or
                ' GetTestItem expands any template.
                With _fixedkey
                    .Connection = dreamconn
                    .Company = companyitem.Company
                    .Email = companyitem.Email
                    .Tel = companyitem.Tel
                    .Fax = companyitem.Fax
                    .Address = companyitem.Address
                    .URL = companyitem.URL
                    .Ph_URL = companyitem.Ph_URL
                    .TodayStyle = companyitem.TodayStyle
                    .NewUpdate = companyitem.NewUpdate
                End With

                ' Real sends are de-duplicated per customer list and step, so a second schedule
                ' item for the same pair is ignored.
                If item.Test = False Then
                    ' アイテムをリストに加える
                    Dim sendli As SendItem = _
                        _sendList.FindKey(item.CustlistId, item.StepNo)
                    If sendli Is Nothing Then
                        Dim senditem As SendItem = GetSendItem(item, accountitem, companyitem, dreamconn)

                        If Not senditem Is Nothing Then
                            _sendList.Add(senditem)
                        End If
                    End If
                Else
                    ' Test sends are de-duplicated per scenario and step instead, since test items
                    ' carry no customer list id.
                    Dim sendli As SendItem = _
                        _sendList.FindTestKey(item.ScenarioId, item.StepNo)
                    If sendli Is Nothing Then
                        'テスト送信の場合
                        Dim testitem As SendItem = GetTestItem(item, accountitem, companyitem, dreamconn)
                        If Not testitem Is Nothing Then
                            _sendList.Add(testitem)
                        End If
                    End If
                End If
            End If


            sw.Stop()
            Logger.DebugOut("[MailSender][DoListCreate]" & sw.ElapsedMilliseconds.ToString() & " ミリ秒")

            Return True
        Catch ex As Exception
            Logger.WarnOut("[MailSender][DoListCreate->Catch]", ex)
            Throw ex
        End Try
    End Function

    '送信リスト用アイテムを３つのデータベースから作る
    Protected Function GetSendItem(ByRef scheduleitem As ScheduleItem, ByRef accountitem As MailAccountItem, ByRef companyitem As CompanyItem, ByRef conn As System.Data.OleDb.OleDbConnection) As SendItem
        ' Reads one joined row of schedule, scenario step and the division's customer master, and
        ' turns it into a SendItem with a personalised subject and body. Returns Nothing when no
        ' row passes the filter, for example when the step is not flagged for delivery or the
        ' customer or step is marked deleted.
        Logger.DebugOut("[MailSender][GetSendItem]")

        'Read用データセット作成
        Dim new_sendItem As SendItem = Nothing

        'Read用データセット
        Dim dsRead As DataTable = Nothing

        Try
            Dim strDiv As String = String.Empty
            ' Same division-to-suffix rule as in DoListCreate.
            If scheduleitem.DivisionNo > 0 Then
                strDiv = (scheduleitem.DivisionNo).ToString()
            End If

            'データベース読み込み処理
            Dim strReadSql As String = "SELECT Q_配信顧客予定.リストID,Q_配信顧客予定.シリアルNo," & _
                "Q_シナリオステップ.配信対象," & _
                "Q_シナリオステップ.ステップID," & _
                "Q_シナリオステップ.PC件名," & _
                "Q_シナリオステップ.PC本文," & _
                "Q_シナリオステップ.携帯件名," & _
                "Q_シナリオステップ.携帯本文," & _
                "Q_シナリオステップ.PC原稿配信可," & _
                "Q_シナリオステップ.携帯原稿配信可," & _
                "顧客マスタ%num%.氏名," & _
                "顧客マスタ%num%.担当者," & _
                "顧客マスタ%num%.勤務先," & _
                "顧客マスタ%num%.部署名," & _
                "顧客マスタ%num%.役職," & _
                "顧客マスタ%num%.Email送信," & _
                "顧客マスタ%num%.Email," & _
                "顧客マスタ%num%.Email送信2," & _
                "顧客マスタ%num%.Email2," & _
                "顧客マスタ%num%.Email送信3," & _
                "顧客マスタ%num%.Email3," & _
                "顧客マスタ%num%.携帯送信," & _
                "顧客マスタ%num%.携帯Email," & _
                "顧客マスタ%num%.携帯送信2," & _
                "顧客マスタ%num%.携帯Email2," & _
                "顧客マスタ%num%.携帯送信3," & _
                "顧客マスタ%num%.携帯Email3," & _
                "IIF((顧客マスタ%num%.Email送信=TRUE AND 顧客マスタ%num%.Email<>'' AND 顧客マスタ%num%.Email IS NOT NULL) OR " & _
                "(顧客マスタ%num%.Email送信2=TRUE AND 顧客マスタ%num%.Email2<>'' AND 顧客マスタ%num%.Email2 IS NOT NULL) OR " & _
                "(顧客マスタ%num%.Email送信3=TRUE AND 顧客マスタ%num%.Email3<>'' AND 顧客マスタ%num%.Email3 IS NOT NULL),1,0) AS PCメール送信可," & _
                 "IIF((顧客マスタ%num%.携帯送信=TRUE AND 顧客マスタ%num%.携帯Email<>'' AND 顧客マスタ%num%.携帯Email IS NOT NULL) OR " & _
                 "(顧客マスタ%num%.携帯送信2=TRUE AND 顧客マスタ%num%.携帯Email2<>'' AND 顧客マスタ%num%.携帯Email2 IS NOT NULL) OR " & _
                 "(顧客マスタ%num%.携帯送信3=TRUE AND 顧客マスタ%num%.携帯Email3<>'' AND 顧客マスタ%num%.携帯Email3 IS NOT NULL),1,0) AS 携帯メール送信可 FROM " & _
             "(Q_配信顧客予定 INNER JOIN 顧客マスタ%num% ON Q_配信顧客予定.顧客番号=顧客マスタ%num%.顧客番号)" & _
             " INNER JOIN Q_シナリオステップ ON (Q_配信顧客予定.ステップNo=Q_シナリオステップ.ステップNo)" & _
             " AND (Q_配信顧客予定.シナリオID=Q_シナリオステップ.シナリオID)" & _
             " WHERE Q_シナリオステップ.シナリオ配信フラグ=True AND Q_シナリオステップ.シナリオ削除フラグ=False AND Q_シナリオステップ.ステップ削除フラグ=False AND" & _
             " Q_配信顧客予定.顧客配信フラグ=1 AND Q_配信顧客予定.顧客削除フラグ=False AND" & _
             " Q_配信顧客予定.顧客リストID={0} AND Q_配信顧客予定.シナリオID={1} AND Q_配信顧客予定.ステップNo={2} AND Q_配信顧客予定.分割番号={3}"


            ' The token is replaced before String.Format runs: division 3 reads 顧客マスタ3, and
            ' division 0 reads the unnumbered table. The {3} filter still uses the raw DivisionNo,
            ' so division 0 matches rows whose division column is 0.
            strReadSql = strReadSql.Replace("%num%", strDiv)

            strReadSql = String.Format(strReadSql, scheduleitem.CustlistId.ToString(), scheduleitem.ScenarioId.ToString(), scheduleitem.StepNo.ToString(), scheduleitem.DivisionNo.ToString())

            OleDbDataHelper.Connection = conn

            dsRead = OleDbDataHelper.SelectQuery(strReadSql)

            ' Only the first row is used if more than one matches.
            If Not dsRead Is Nothing AndAlso dsRead.Rows.Count > 0 Then
                Dim dr As DataRow = dsRead.Rows(0)

                '不正な文字を交換
                With _fixedkey
                    ' The trimmed customer fields go into the converter before the ReplaceKey
                    ' calls below. The item's own CustName is stored untrimmed.
                    .CustName = dr("氏名").ToString().Trim()
                    .TantoName = dr("担当者").ToString().Trim()
                    .CustOffice = dr("勤務先").ToString().Trim()
                    .CustSection = dr("部署名").ToString().Trim()
                    .CustPost = dr("役職").ToString().Trim()
                End With

                '相手の情報
                new_sendItem = New SendItem()
                With new_sendItem
                    .CustlistId = scheduleitem.CustlistId
                    .CustNo = scheduleitem.CustNo
                    .ScenarioId = scheduleitem.ScenarioId
                    .ScenarioName = scheduleitem.ScenarioName
                    .StepNo = scheduleitem.StepNo
                    .SendDate = scheduleitem.SendDate
                    .DivisionNo = scheduleitem.DivisionNo
                    ' CInt and CBool throw on DBNull. A null in any of these columns therefore
                    ' aborts the whole list phase through the rethrows in DoListCreate and DoProc.
                    .SendTarget = CInt(dr("配信対象"))
                    .SteplistId = CInt(dr("リストID"))
                    .SerialNo = CInt(dr("シリアルNo"))
                    .StepId = CInt(dr("ステップID"))
                    .Test = scheduleitem.Test

                    '送信先
                    .CustName = dr("氏名").ToString()
                    .PcEmail1 = dr("Email").ToString()
                    .PcEmail1Flag = CBool(dr("Email送信"))
                    .PcEmail2 = dr("Email2").ToString()
                    .PcEmail2Flag = CBool(dr("Email送信2"))
                    .PcEmail3 = dr("Email3").ToString()
                    .PcEmail3Flag = CBool(dr("Email送信3"))

                    .MobileEmail1 = dr("携帯Email").ToString()
                    .MobileEmail1Flag = CBool(dr("携帯送信"))
                    .MobileEmail2 = dr("携帯Email2").ToString()
                    .MobileEmail2Flag = CBool(dr("携帯送信2"))
                    .MobileEmail3 = dr("携帯Email3").ToString()
                    .MobileEmail3Flag = CBool(dr("携帯送信3"))

                    '先方用件名本文作成
                    .PcSubject = _fixedkey.ReplaceKey(dr("PC件名").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    .PcBody = _fixedkey.ReplaceKey(dr("PC本文").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    .MobileSubject = _fixedkey.ReplaceKey(dr("携帯件名").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    .MobileBody = _fixedkey.ReplaceKey(dr("携帯本文").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")

                    '原稿配信可否
                    .PcSendMatch = (CInt(dr("PC原稿配信可")) = 1 AndAlso CInt(dr("PCメール送信可")) = 1)
                    ' Each match flag needs the step's draft flag and also the query's computed
                    ' column. That column is 1 when at least one of the three address slots for
                    ' the channel is enabled, non-empty and not null.
                    .MobileSendMatch = (CInt(dr("携帯原稿配信可")) = 1 AndAlso CInt(dr("携帯メール送信可")) = 1)

                    'アカウント
                    .MailAccount = accountitem
                End With
            End If
        Catch ex As Exception
            Logger.WarnOut("[MailSender][GetSendItem->Catch]", ex)
            Throw ex
        Finally
            If Not dsRead Is Nothing Then
                dsRead.Dispose()
            End If
        End Try
        Return new_sendItem
    End Function

    'スケジュールアイテムからテスト送信の送信リスト用アイテムを作る
    Protected Function GetTestItem(ByRef scheduleitem As ScheduleItem, ByRef accountitem As MailAccountItem, ByRef companyitem As CompanyItem, ByRef conn As System.Data.OleDb.OleDbConnection) As SendItem
        ' Builds a test SendItem from the test-send table joined to the scenario step, addressed
        ' to the account's own Email on both channels. Customer placeholders get fixed test
        ' values, and TestTitle and TestMessage are put in front of the subject and body.
        Logger.DebugOut("[MailSender][GetTestItem]")

        'Read用データセット作成
        Dim new_sendItem As SendItem = Nothing
        'Read用データセット
        Dim dsRead As DataTable = Nothing

        Try
            'データベース読み込み処理
            Dim strReadSql As String = "SELECT Q_シナリオステップ.配信対象," & _
                "Q_シナリオステップ.ステップID," & _
                "Q_シナリオステップ.PC件名," & _
                "Q_シナリオステップ.PC本文," & _
                "Q_シナリオステップ.携帯件名," & _
                "Q_シナリオステップ.携帯本文," & _
                "Q_シナリオステップ.PC原稿配信可," & _
                "Q_シナリオステップ.携帯原稿配信可" & _
             " FROM " & _
                "ステップ送信テスト INNER JOIN Q_シナリオステップ ON (ステップ送信テスト.ステップNo=Q_シナリオステップ.ステップNo)" & _
             " AND (ステップ送信テスト.シナリオID=Q_シナリオステップ.シナリオID)" & _
             " WHERE" & _
             " Q_シナリオステップ.シナリオ削除フラグ=False AND Q_シナリオステップ.ステップ削除フラグ=False AND" & _
             " ステップ送信テスト.シナリオID={0} AND ステップ送信テスト.ステップNo={1} AND ステップ送信テスト.分割番号={2}"

            ' Unlike GetSendItem, there is no delivery-flag condition, and the filters use the
            ' scenario, step and raw DivisionNo only.
            strReadSql = String.Format(strReadSql, scheduleitem.ScenarioId.ToString(), scheduleitem.StepNo.ToString(), scheduleitem.DivisionNo.ToString())

            OleDbDataHelper.Connection = conn
            dsRead = OleDbDataHelper.SelectQuery(strReadSql)

            If Not dsRead Is Nothing AndAlso dsRead.Rows.Count > 0 Then
                Dim dr As DataRow = dsRead.Rows(0)

                '不正な文字を交換
                With _fixedkey
                    .CustName = "テスト顧客"
                    .TantoName = "テスト担当者"
                    .CustOffice = "テスト勤務先"
                    .CustSection = "テスト部署"
                    .CustPost = "テスト役職"
                End With

                '相手の情報
                new_sendItem = New SendItem()
                With new_sendItem
                    .ScenarioId = scheduleitem.ScenarioId
                    .ScenarioName = scheduleitem.ScenarioName
                    .StepNo = scheduleitem.StepNo
                    .DivisionNo = scheduleitem.DivisionNo
                    .SendTarget = CInt(dr("配信対象"))
                    .StepId = CInt(dr("ステップID"))
                    .Test = scheduleitem.Test

                    ' Without an account the addresses stay unset. DoProc does not send such an
                    ' item anyway, since its MailAccount is Nothing.
                    If Not accountitem Is Nothing Then
                        .PcEmail1 = accountitem.Email
                    End If
                    'Email送信
                    .PcEmail1Flag = True
                    .PcEmail2Flag = True
                    .PcEmail3Flag = True
                    If Not accountitem Is Nothing Then
                        .MobileEmail1 = accountitem.Email
                    End If
                    '携帯送信
                    .MobileEmail1Flag = True
                    .MobileEmail2Flag = True
                    .MobileEmail3Flag = True
                    '先方用件名本文作成
                    .PcSubject = SharedParameter.TestTitle & _
                        _fixedkey.ReplaceKey(dr("PC件名").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    ' The test message sits on its own line ahead of the expanded body.
                    .PcBody = SharedParameter.TestMessage & vbCrLf & _
                        _fixedkey.ReplaceKey(dr("PC本文").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    .MobileSubject = SharedParameter.TestTitle & _
                        _fixedkey.ReplaceKey(dr("携帯件名").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    .MobileBody = SharedParameter.TestMessage & vbCrLf & _
                        _fixedkey.ReplaceKey(dr("携帯本文").ToString(), FixedKeyConverter.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                    '原稿配信可否
                    .PcSendMatch = (CInt(dr("PC原稿配信可")) = 1)
                    ' Only the draft flags decide the match here, because the recipient is the
                    ' account itself rather than a customer record.
                    .MobileSendMatch = (CInt(dr("携帯原稿配信可")) = 1)
                    'アカウント
                    .MailAccount = accountitem
                End With
            End If
        Catch ex As Exception
            Logger.WarnOut("[MailSender][GetTestItem->Catch]", ex)
            Throw ex
        Finally
            If Not dsRead Is Nothing Then
                dsRead.Dispose()
            End If
        End Try
        Return new_sendItem
    End Function


    ''' <summary>
    ''' Reads one account row for the account number and division from the mail database, or returns
    ''' Nothing if there is none. Both stored passwords pass through DecodingPassword before they
    ''' are kept on the item.
    ''' </summary>
    Protected Function GetMailAccountItem(ByRef accountNo As Long, ByRef divisionNo As Long, ByRef conn As System.Data.OleDb.OleDbConnection) As MailAccountItem
        Logger.DebugOut("[MailSender][GetMailAccountItem]")
        Dim dsread As DataTable = Nothing
        Dim accountitem As MailAccountItem = Nothing

        Try
            Dim strReadSql As String = "SELECT * FROM メールアカウントマスタ" & _
                " WHERE 番号={0} AND 分割番号={1}"
            ' Division 0 is written as "0" here, not as an empty suffix, because it is compared
            ' with a column value rather than used in a name.
            Dim strDiv As String = (divisionNo).ToString()

            strReadSql = String.Format(strReadSql, accountNo.ToString(), strDiv)

            OleDbDataHelper.Connection = conn

            dsread = OleDbDataHelper.SelectQuery(strReadSql)

            If Not dsread Is Nothing AndAlso dsread.Rows.Count > 0 Then
                Dim dr As DataRow = dsread.Rows(0)

                '値のセット
                accountitem = New MailAccountItem()
                With accountitem
                    .AccountNo = accountNo
                    .DivisionNo = divisionNo
                    .SenderName = dr("名前").ToString()
                    .Email = dr("Email").ToString()
                    .Account = dr("アカウント名").ToString()
                    .Password = DecodingPassword(dr("パスワード").ToString())
                    .PopServer = dr("POP3").ToString()
                    ' CInt and CBool throw on a null port, flag, day-count or timeout column, and
                    ' the exception is rethrown to DoListCreate.
                    .PopPortNo = CInt(dr("POP3ポート番号"))
                    .SmtpAccount = dr("SMTP認証アカウント").ToString()
                    .SmtpPassword = DecodingPassword(dr("SMTP認証パスワード").ToString())
                    .SmtpServer = dr("SMTP").ToString()
                    .SmtpPortNo = CInt(dr("SMTPポート番号"))
                    .SmtpAuth = CInt(dr("SMTP認証"))
                    .ServerCopy = CBool(dr("サーバーにコピー"))
                    .ServerDelete = CInt(dr("保管日数"))
                    .TimeOut = CInt(dr("タイムアウト"))
                End With
            End If
        Catch ex As Exception
            Logger.WarnOut("[MailSender][GetMailAccountInfo->Catch]", ex)
            Throw ex
        Finally
            If Not dsread Is Nothing Then
                dsread.Dispose()
            End If
        End Try
        Return accountitem
    End Function

    'パスワードをデコードして返す
    Protected Function DecodingPassword(ByRef password As String) As String
        ' Walks the stored string from its last character to its first, so the output is reversed.
        ' Each character code is lowered by one and then remapped in two ranges.
        Logger.DebugOut("[MailSender][DecodingPassword]")
        Dim new_pass As String = String.Empty

        ' An empty input skips the loop and returns an empty string.
        Dim i As Integer = password.Length
        Do Until i < 1
            Dim asc_item As Integer = Asc(Mid(password, i, 1))
            Dim asc_value As Integer = asc_item - 1
            ' After the decrement, codes 58 to 64 move down by 7 and codes 92 to 96 move down by
            ' 5; for instance 60 becomes 53 and 95 becomes 90. All other codes are kept as they
            ' are.
            If asc_value >= 58 And asc_value <= 64 Then
                asc_value = asc_value - 65 + 58
            ElseIf asc_value >= 92 And asc_value <= 96 Then
                asc_value = asc_value - 97 + 92
            End If
            new_pass = new_pass & Chr(asc_value)
            i = i - 1
        Loop

        Return new_pass
    End Function

    ''' <summary>
    ''' Collects the company's contact details and two display settings from three INI files into a
    ''' new CompanyItem, or rethrows any read failure.
    ''' </summary>
    Protected Function GetCompanyItem(ByRef div As String) As CompanyItem
        Logger.DebugOut("[MailSender][GetCompanyItem]")
        Dim new_company As CompanyItem = Nothing

        Using ini As New IniProfile
            Try
                new_company = New CompanyItem

                With ini
                    ' The config and data file names carry the %num% division token. The homepage
                    ' file further down has none, so all divisions share its NewUpDate value.
                    .FileName = _systemfilePath & SharedParameter.SystemConfig.Replace("%num%", div)
                    .ApplicationName = "Printer"
                    .KeyName = "Company"
                    new_company.Company = (.GetString(String.Empty))

                    .KeyName = "Address"
                    new_company.Address = .GetString(String.Empty)

                    .KeyName = "Tel"
                    new_company.Tel = .GetString(String.Empty)

                    .KeyName = "Fax"
                    new_company.Fax = .GetString(String.Empty)

                    .KeyName = "URL"
                    new_company.URL = .GetString(String.Empty)

                    .KeyName = "PhURL"
                    new_company.Ph_URL = .GetString(String.Empty)

                    .KeyName = "Email"
                    new_company.Email = .GetString(String.Empty)

                    '固定プロパティファイル
                    'Today Style
                    .FileName = _systemfilePath & SharedParameter.SystemData.Replace("%num%", div)

                    .ApplicationName = "CustomFixedProperty"
                    .KeyName = "TodayStyle"
                    new_company.TodayStyle = .GetInteger(0)

                    'ホームページ
                    'NewUpDate
                    .FileName = _systemfilePath & SharedParameter.SystemHomepage

                    .ApplicationName = "Homepage"
                    .KeyName = "NewUpDate"
                    new_company.NewUpdate = .GetInteger(1)

                End With
            Catch ex As Exception
                Logger.WarnOut("[MailSender][GetCompanyInfo->Catch]", ex)
                Throw ex
            End Try
            ' Returning inside Using still disposes the IniProfile.
            Return new_company
        End Using
    End Function


    '１ステップ分のメールの送信処理を行う
    Protected Function DoSendStepmail(ByRef item As SendItem, ByRef msgpc As MessageStream, ByRef msgmobile As MessageStream) As Boolean
        ' Sends the item on each channel it can use and records why a targeted channel could not
        ' be used. Returns True when at least one channel sent. Each MessageStream is created here
        ' and handed back through the ByRef parameters, so DoDataUpdate can store it and DoProc
        ' can close it.
        Logger.DebugOut("[MailSender][DoSendStepmail]")
        Dim blnRet As Boolean = False

        Dim strAlertMessage As String = "不明なエラーが発生しました。"

        ' Results are reset first, so SendLogWrite and DoDataUpdate do not read values left over
        ' from an earlier pass.
        item.PcSendResult = False
        item.MobileSendResult = False

        ' First case: at least one channel is sendable. A channel that is a target but not
        ' sendable only gets a Warning, since the other channel may still go out.
        If item.CanPcSend OrElse item.CanMobileSend Then
            If item.CanPcSend Then
                msgpc = New MessageStream()
                item.PcSendResult = MailSend(EnumSendType.Pc, item, msgpc)
            ElseIf item.IsPcTarget Then
                'PC送信に該当するが設定上送信できないのであればエラーレベルは2を設定する
                If item.ToPcAddress = String.Empty Then
                    'PCのメールアドレスがないのであれば警告にする
                    strAlertMessage = item.CustName & " 様の送信可能なPC用メールアドレスが見つかりません。"
                ElseIf item.PcSubject = String.Empty Then
                    '送出タイトルがないのであれば警告にする
                    strAlertMessage = "シナリオ名： " & item.ScenarioName & " のPC用配信原稿が見つかりません。"
                End If
                '警告用イベントを呼び出す
                RaiseEvent ProcessAlert(Me, New EventArgs(), strAlertMessage)

                ' If neither the address nor the subject is missing, the message stays the generic
                ' unknown-error text.
                item.AlertLevel = SendItem.EnumSendAlertLevel.Warning
                item.AlertMessage = strAlertMessage
                item.AlertDate = Date.Now
            End If
            If item.CanMobileSend Then
                msgmobile = New MessageStream()
                item.MobileSendResult = MailSend(EnumSendType.Mobile, item, msgmobile)
            ElseIf item.IsMobileTarget Then
                If item.ToMobileAddress = String.Empty Then
                    strAlertMessage = item.CustName & " 様の送信可能な携帯用メールアドレスが見つかりません。"
                ElseIf item.MobileSubject = String.Empty Then
                    strAlertMessage = "シナリオ名： " & item.ScenarioName & " の携帯用配信原稿が見つかりません。"
                End If
                '警告用イベントを呼び出す
                RaiseEvent ProcessAlert(Me, New EventArgs(), strAlertMessage)

                ' A mobile warning replaces a PC warning set above, so only the last one reaches
                ' the item and the log.
                item.AlertLevel = SendItem.EnumSendAlertLevel.Warning
                item.AlertMessage = strAlertMessage
                item.AlertDate = Date.Now
            End If
            ' Or on two Booleans: True if either channel sent.
            blnRet = item.PcSendResult Or item.MobileSendResult
        Else
            ' Second case: nothing is sendable, which is an Error. When both channels are targets,
            ' the mobile message overwrites the PC one; when neither is a target, the generic text
            ' is used.
            If item.IsPcTarget OrElse item.IsMobileTarget Then
                If item.IsPcTarget Then
                    If item.ToPcAddress = String.Empty Then
                        strAlertMessage = "配信対象がPCまたは両方ですが " & item.CustName & " 様の送信可能なPC用のメールアドレスが見つかりません。"
                    ElseIf item.PcSubject = String.Empty Then
                        strAlertMessage = "配信対象がPCまたは両方ですがシナリオ名： " & item.ScenarioName & " のPC用の配信原稿が見つかりません。"
                    End If
                End If
                If item.IsMobileTarget Then
                    If item.ToMobileAddress = String.Empty Then
                        strAlertMessage = "配信対象が携帯または両方ですが " & item.CustName & " 様の送信可能な携帯用のメールアドレスが見つかりません。"
                    ElseIf item.MobileSubject = String.Empty Then
                        strAlertMessage = "配信対象が携帯または両方ですがシナリオ名： " & item.ScenarioName & " の携帯用の配信原稿が見つかりません。"
                    End If
                End If
            End If
            '警告用イベントを呼び出す
            RaiseEvent ProcessAlert(Me, New EventArgs(), strAlertMessage)

            item.AlertLevel = SendItem.EnumSendAlertLevel.Error
            item.AlertMessage = strAlertMessage
            item.AlertDate = Date.Now
        End If


        Return blnret
    End Function


    ''' <summary>
    ''' Composes a plain-text message for one channel into msg and sends it through a SendMail
    ''' opened with the item's account. Any exception becomes an Error alert on the item and a False
    ''' result, so DoSendStepmail goes on to the other channel.
    ''' </summary>
    Protected Function MailSend(ByVal target As EnumSendType, ByRef item As SendItem, ByRef msg As MessageStream) As Boolean
        Logger.DebugOut("[MailSender][MailSend]")

        Dim blnResult As Boolean
        If item Is Nothing Then
            Return False
        End If
        Using sender As New SendMail()
            Try
                '送信実行
                'アカウント
                Dim accountitem As MailAccountItem = item.MailAccount
                ' MailFrom(True) supplies the friendly name, user and domain for the From header.
                ' MailFrom(False).Address becomes the Reply-To header below.
                Dim fromaddress As MailAddress = accountitem.MailFrom(True)
                Dim toaddress As String = String.Empty
                Dim title As String = String.Empty
                Dim body As String = String.Empty

                '送信フォーマットは当初はテキストのみ

                Select Case target
                    Case EnumSendType.Pc
                        toaddress = item.ToPcAddress
                        title = item.PcSubject
                        body = item.PcBody
                    Case EnumSendType.Mobile
                        toaddress = item.ToMobileAddress
                        title = item.MobileSubject
                        body = item.MobileBody
                End Select
                msg.To.Clear()
                msg.CC.Clear()
                msg.BCC.Clear()
                ' ISO-2022-JP has no half-width katakana, which is why the friendly name, subject
                ' and body all pass through ReplacingProhibitionWord.
                msg.Charset = "ISO-2022-JP"
                msg.From = New MailAddress(ReplacingProhibitionWord(fromaddress.Friendly), fromaddress.User, fromaddress.Domain)
                ' Several recipients are separated by semicolons, and the optional BCC list uses
                ' the same separator.
                msg.To = New MailAddresses(toaddress, ";")
                If SystemParameter.BccAddress <> String.Empty Then
                    msg.BCC = New MailAddresses(SystemParameter.BccAddress, ";")
                End If
                msg.Header.Add(HeaderLabelType.ReplyTo, accountitem.MailFrom(False).Address)
                msg.Subject = ReplacingProhibitionWord(title)
                ' Widening runs before wrapping, so LinesAutoReturn counts the characters that are
                ' actually sent.
                msg.Text = LinesAutoReturn(ReplacingProhibitionWord(body))

                '送信
                sender.Open(accountitem)
                ' Open and Send may throw. The Finally closes the sender in every case, and the
                ' Using then disposes it.
                blnResult = sender.Send(item, msg)

            Catch ex As Exception
                Logger.WarnOut("[MailSender][DoSend->Catch]", ex)
                '警告用イベントを呼び出す
                RaiseEvent ProcessAlert(Me, New EventArgs(), ex.Message)

                item.AlertLevel = SendItem.EnumSendAlertLevel.Error
                item.AlertMessage = ex.Message
                item.AlertDate = Date.Now
                blnResult = False
            Finally
                sender.Close()
            End Try
        End Using
        Return blnResult
    End Function


    ''' <summary>
    ''' Hard-wraps each CRLF-separated line at SystemParameter.AutoReturn characters and joins the
    ''' pieces with CRLF. With AutoReturn 10, a 25-character line becomes lines of 10, 10 and 5
    ''' characters; a line of exactly 10 is left alone.
    ''' </summary>
    Protected Function LinesAutoReturn(ByRef text As String) As String
        Logger.DebugOut("[MailSender][LinesAutoReturn]")
        Dim converted As String = String.Empty
        ' Only CRLF splits lines, so a lone LF stays inside a line and counts toward its length.
        For Each line As String In Split(text, vbCrLf)
            ' A separator is added only once something has been written, so blank lines at the
            ' very start of the text produce no line break.
            If converted <> String.Empty Then
                converted = converted & vbCrLf
            End If
            If line.Length > SystemParameter.AutoReturn Then
                Dim str As String = line
                ' Each pass removes AutoReturn characters, so the loop needs AutoReturn above zero
                ' to end.
                While str.Length > SystemParameter.AutoReturn
                    converted = converted & str.Substring(0, SystemParameter.AutoReturn) & vbCrLf
                    str = str.Substring(SystemParameter.AutoReturn)
                End While
                converted = converted & str
            Else
                converted = converted & line
            End If
        Next
        Return converted
    End Function


    '本文見出し、件名に使える半角ｶﾅを全角化する
    Protected Function ReplacingProhibitionWord(ByRef word As String) As String
        '半角ｶﾅの正規表現
        '\uFF61-\uFF9F
        ' Whole runs of U+FF61–U+FF9F are matched, so one StrConv call sees a kana together with
        ' any following sound marks.
        Return System.Text.RegularExpressions.Regex.Replace(word, "[\uFF61-\uFF9F]+", AddressOf HalfKanaReplacer)
    End Function


    ''' <summary>
    ''' Match evaluator for ReplacingProhibitionWord: converts each matched half-width run to full
    ''' width with StrConv, passing 0 as the locale ID.
    ''' </summary>
    Protected Function HalfKanaReplacer(ByVal m As System.Text.RegularExpressions.Match) As String
        Return StrConv(m.ToString(), VbStrConv.Wide, 0)
    End Function

    ''' <summary>
    ''' Persists the result of one send. A real item with at least one successful channel stores
    ''' each sent message in the mail database and moves its schedule row to history, each database
    ''' in its own transaction. A test item only has its test-send row deleted. Returns True in
    ''' those cases and False otherwise, including on any exception, which is caught here and not
    ''' rethrown.
    ''' </summary>
    Protected Function DoDataUpdate(ByRef item As SendItem, ByRef msgpc As MessageStream, ByRef msgmobile As MessageStream) As Boolean
        Logger.DebugOut("[MailSender][DoDataUpdate]")
        Dim blnResult As Boolean = False
        Dim dreamconn As OleDbConnection = Nothing
        Dim logconn As OleDbConnection = Nothing
        Dim dreamTran As OleDbTransaction = Nothing
        Dim logTran As OleDbTransaction = Nothing

        Try
            If item.Test = False Then
                'テスト送信ではない
                If item.PcSendResult OrElse item.MobileSendResult Then
                    '送信が一回でも行われている場合
                    dreamconn = New OleDbConnection(_dreamConnectionString)
                    logconn = New OleDbConnection(_mailConnectionString)
                    dreamconn.Open()               'データベースへ接続
                    ' Each transaction begins right after its Open so every command below can be
                    ' enlisted; OleDb rejects a command without the transaction while one is
                    ' pending on its connection.
                    dreamTran = dreamconn.BeginTransaction()
                    logconn.Open()
                    logTran = logconn.BeginTransaction()

                    ' AchieveDate is set once here and used by MailStore for the folder row and by
                    ' StepUpdate for the history row and the date shift.
                    item.AchieveDate = Date.Now
                    'PC
                    If item.PcSendResult Then
                        MailStore(EnumSendType.Pc, item, msgpc, logconn, logTran)
                    End If
                    'Mobile
                    If item.MobileSendResult Then
                        MailStore(EnumSendType.Mobile, item, msgmobile, logconn, logTran)
                    End If
                    StepUpdate(item, dreamconn, dreamTran)                  '配信予定リストから配信履歴リストへの移動

                    dreamTran.Commit()
                    logTran.Commit()

                    blnResult = True
                End If
            End If

            ' A test item takes this path whether or not any channel sent, so its test row is
            ' removed after every attempt that reaches DoDataUpdate.
            If item.Test Then
                '送信テストの場合はテスト送信データを削除する
                'データベース準備
                dreamconn = New OleDbConnection(_dreamConnectionString)
                dreamconn.Open()               'データベースへ接続
                dreamTran = dreamconn.BeginTransaction()
                SendTestDelete(item, dreamconn, dreamTran)
                dreamTran.Commit()
                blnResult = True
            End If
        Catch ex As Exception
            ' Both transactions are rolled back, so neither database keeps part of this item's
            ' update. The item is marked Error, and DoProc counts it as failed.
            If Not dreamTran Is Nothing Then
                dreamTran.Rollback()
            End If
            If Not logTran Is Nothing Then
                logTran.Rollback()
            End If
            Logger.WarnOut("[MailSender][DoDataUpdate->Catch]", ex)
            '警告用イベントを呼び出す
            RaiseEvent ProcessAlert(Me, New EventArgs(), ex.Message)

            item.AlertLevel = SendItem.EnumSendAlertLevel.Error
            item.AlertMessage = ex.Message
            item.AlertDate = Date.Now
        Finally
            If Not dreamconn Is Nothing Then
                If dreamconn.State = ConnectionState.Open Then
                    dreamconn.Close()
                End If
                dreamconn.Dispose()
            End If
            If Not logconn Is Nothing Then
                If logconn.State = ConnectionState.Open Then
                    logconn.Close()
                End If
                logconn.Dispose()
            End If
        End Try
        Return blnResult
    End Function


    ''' <summary>
    ''' Writes one sent message to an .eml file named after the channel's GUID and records it as a
    ''' row in the division's mail folder table, inside the caller's transaction. Exceptions are
    ''' logged and rethrown so that DoDataUpdate rolls back.
    ''' </summary>
    Protected Function MailStore(ByVal target As EnumSendType, ByRef item As SendItem, ByRef msg As MessageStream, ByRef conn As OleDbConnection, ByRef tran As OleDbTransaction) As Boolean
        Logger.DebugOut("[MailSender][MailStore]")
        Dim result As Boolean
        'MailMessage用データセット
        Dim fs As FileStream = Nothing
        Dim Command As OleDbCommand = Nothing

        Try
            Dim strDiv As String = String.Empty

            If item.DivisionNo > 0 Then
                strDiv = (item.DivisionNo).ToString()
            End If

            '保存したメールを職員のフォルダへ移動する
            '件名，日付、時間を職員のデータベースへ追記する
            Dim subject As String = String.Empty
            Dim mailGuid As Guid = Nothing
            Select Case target
                Case EnumSendType.Pc
                    subject = item.PcSubject
                    mailGuid = item.PcGuid
                Case EnumSendType.Mobile
                    subject = item.MobileSubject
                    mailGuid = item.MobileGuid
            End Select

            ' The store path's %num% token gets the same suffix as the table name, and the
            ' directory is created on first use.
            Dim DirPath As String = _storefilePath.Replace("%num%", strDiv)
            If Not IO.Directory.Exists(DirPath) Then
                '存在しないのであれば作る
                IO.Directory.CreateDirectory(DirPath)
            End If


            ' The path is concatenated directly, so the store path must end with a separator.
            ' Format B writes the GUID inside braces, and FileMode.Create overwrites an existing
            ' file of the same name.
            fs = New FileStream(DirPath & mailGuid.ToString("B") & ".eml", FileMode.Create)
            'store to the filestream.
            msg.Store(fs)

            'データベースに記録
            Command = conn.CreateCommand()

            Command.Transaction = tran
            Command.CommandType = CommandType.Text
            ' The three ? placeholders are positional in OleDb: they bind to the subject, sender
            ' name and email parameters in the order those are added, whatever their names. The
            ' date is written with slashes in the invariant culture.
            Dim tablenamesrc As String = "INSERT INTO メールフォルダ%num% (GOID,顧客番号,フラグ,重要度,受信日,受信時間,件名,差出人,アドレス,添付ファイル数,保存フォルダ,アカウントID,担当ID,分類,PIN) VALUES ('{0}',{1},3,3,'{2}','{3}',?,?,?,0,'{4}',{5},0,1,False)"
            Command.CommandText = String.Format(tablenamesrc.Replace("%num%", strDiv), mailGuid.ToString("B"), _
                item.CustNo, item.AchieveDate.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo), _
                item.AchieveDate.ToString("HH:mm:ss"), "送信済フォルダ\", item.MailAccount.AccountNo)
            ' If(..., String.Empty) turns a Nothing into an empty string, so each placeholder
            ' receives a value.
            Command.Parameters.AddWithValue("@Subject", If(subject, String.Empty))
            Command.Parameters.AddWithValue("@SenderName", If(item.MailAccount.SenderName, String.Empty))
            Command.Parameters.AddWithValue("@Email", If(item.MailAccount.Email, String.Empty))
            Command.ExecuteNonQuery()   'INSERT	
            result = True
        Catch ex As Exception
            Logger.WarnOut("[MailSender][MailStore->Catch]", ex)
            Throw ex
        Finally
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()
            End If
            If Not Command Is Nothing Then
                Command.Dispose()
            End If
        End Try
        Return result
    End Function

    'ステップＵＰである
    '配信予定リストから該当を削除し、配信履歴リストに追加する。
    Protected Function StepUpdate(ByRef item As SendItem, ByRef conn As System.Data.OleDb.OleDbConnection, ByRef tran As OleDbTransaction) As Boolean
        ' Runs three updates for a sent item inside the main-database transaction: move the
        ' schedule row to history, shift later steps by the delay, and close the customer list
        ' once no schedule rows remain. If the schedule row is already gone, nothing changes and
        ' True is still returned.
        Logger.DebugOut("[MailSender][StepUpdate]")
        Dim sqlstring As String = String.Empty
        Dim dt As New Data.DataTable()

        Try
            sqlstring = String.Format("SELECT * FROM 配信予定リスト WHERE リストID={0}", _
                item.SteplistId.ToString())
            Using da As New OleDb.OleDbDataAdapter(sqlstring, conn)
                ' The SELECT is enlisted in the open transaction, as OleDb requires for any
                ' command on this connection.
                da.SelectCommand.Transaction = tran
                da.Fill(dt)
            End Using

            ' Order matters here. FinishDeliveryUpdate counts the remaining schedule rows, so it
            ' has to run after SendStepMove's delete.
            If dt.Rows.Count > 0 Then
                'データベース上のデータの削除と移行を行う
                SendStepMove(item, conn, tran, dt.Rows(0))
                '送信日時の変更を行う
                SendDateChange(item, conn, tran)
                '配信停止の更新を行う
                FinishDeliveryUpdate(item, conn, tran)
            End If

            Return True
        Catch ex As Exception
            Logger.WarnOut("[MailSender][StepUpdate->Catch]", ex)
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Function

    '送信済みステップを送信リストから削除し、送信ステップに移動する
    Protected Function SendStepMove(ByRef item As SendItem, ByRef conn As OleDbConnection, ByRef tran As OleDbTransaction, ByRef row As DataRow) As Boolean
        ' Inserts the history row for the sent step and deletes its schedule row, both on the
        ' caller's transaction.
        Logger.DebugOut("[MailSender][SendStepMove]")
        Dim command As OleDbCommand = Nothing
        Dim sqlstring As String = String.Empty
        Dim pcguid As String = Nothing
        ' A GUID is recorded only for a channel that sent. For the other channel the string stays
        ' Nothing, which String.Format renders as empty, so the column gets ''.
        If item.PcSendResult Then
            pcguid = item.PcGuid.ToString("B")
        End If
        Dim mobileguid As String = Nothing
        If item.MobileSendResult Then
            mobileguid = item.MobileGuid.ToString("B")
        End If
        Try
            'データベースコマンドの設定
            command = conn.CreateCommand()
            command.Transaction = tran
            command.CommandType = CommandType.Text


            'Dreamのデータベース
            '送信履歴リストへの追加の更新
            '追加　---------------------------------------
            sqlstring = "INSERT INTO 配信履歴リスト (顧客リストID,シリアルNo,ステップID,ステップNo,送信日時,送信済フラグ,PCGUID,携帯GUID,分割番号,更新日時,更新者)" & _
                               " VALUES ({0},{1},{2},{3},#{4}#,TRUE,'{5}','{6}',{7},#{8}#,?)"
            ' Dates are written as #yyyy/MM/dd HH:mm:ss# literals in the invariant culture: the
            ' send time is AchieveDate and the update time is now. The single ? binds to
            ' SharedParameter.UniqueName.
            command.CommandText = String.Format(sqlstring, item.CustlistId.ToString(), _
                item.SerialNo.ToString(), item.StepId.ToString(), item.StepNo.ToString(), _
                item.AchieveDate.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo), _
                pcguid, mobileguid, _
                item.DivisionNo.ToString(), _
                Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            command.Parameters.AddWithValue("@UniqueName", If(SharedParameter.UniqueName, String.Empty))
            command.ExecuteNonQuery()

            'Dreamのデータベース
            '次のステップのDELETE
            '削除　---------------------------------------
            command.CommandType = CommandType.Text
            ' The parameter list is cleared so the DELETE, which has no placeholders, runs without
            ' the UniqueName value.
            command.Parameters.Clear()

            command.CommandText = String.Format("DELETE FROM 配信予定リスト WHERE リストID={0}", _
                item.SteplistId.ToString())
            command.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Logger.WarnOut("[MailSender][SendStepMove->Catch]", ex)
            Throw ex
        Finally
            If Not command Is Nothing Then
                'データベースコマンドの破棄
                command.Dispose()
            End If
        End Try
    End Function


    '該当した後ろのステップの送信日時を変更する
    Protected Function SendDateChange(ByRef item As SendItem, ByRef conn As OleDbConnection, ByRef tran As OleDbTransaction) As Boolean
        ' Shifts the send time of every later step of the same customer list by the number of
        ' whole days the current step was late.
        Logger.DebugOut("[MailSender][SendDateChange]")
        Dim sqlstring As String = String.Empty
        Dim dt As New Data.DataTable()
        Try

            '差の日数を求める
            Dim pas As Integer = (item.AchieveDate.Date).Subtract(item.SendDate.Date).Days
            ' Only calendar dates count. A step scheduled for the 1st and sent at any time on the
            ' 4th gives pas 3, and each later step then moves 3 days forward. Sending on or before
            ' the scheduled day changes nothing and returns False.
            If pas > 0 Then
                sqlstring = String.Format("SELECT * FROM 配信予定リスト WHERE 顧客リストID={0} AND ステップNo>{1} ORDER BY 送信日時 ASC", _
                               item.CustlistId.ToString(), item.StepNo.ToString())
                Using da As New OleDb.OleDbDataAdapter(sqlstring, conn)
                    da.SelectCommand.Transaction = tran

                    da.Fill(dt)


                    If dt.Rows.Count > 0 Then

                        '順次書き換え
                        For Each row As DataRow In dt.Rows
                            Dim sousindate As Date = CDate(row("送信日時"))
                            Dim KaisiDate As Date = sousindate.AddDays(pas)
                            ' Only the send time and the update fields change, and the time of day
                            ' of the send time is kept.
                            row("送信日時") = KaisiDate
                            row("更新日時") = Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                            row("更新者") = SharedParameter.UniqueName
                        Next


                        ' OleDbCommandBuilder derives the UPDATE from the SELECT *, which needs a
                        ' primary key or unique column in the table. The generated command has to
                        ' be enlisted in the transaction by hand.
                        Using builder As New OleDb.OleDbCommandBuilder(da)
                            da.UpdateCommand = builder.GetUpdateCommand()
                            da.UpdateCommand.Transaction = tran
                            da.Update(dt)
                        End Using
                    End If
                End Using

                Return True
            End If
            Return False
        Catch ex As Exception
            Logger.WarnOut("[MailSender][SendDateChange->Catch]", ex)
            Throw ex
        Finally
            dt.Dispose()
        End Try
    End Function


    '配信停止の処理を行う
    '配信予定リストが空になったら配信停止として終了とする。
    Protected Function FinishDeliveryUpdate(ByRef item As SendItem, ByRef conn As OleDbConnection, ByRef tran As OleDbTransaction) As Boolean
        ' Once a customer list has no schedule rows left, sets its 配信フラグ to 2 and writes the
        ' update stamp. Returns True only when that update ran.
        Logger.DebugOut("[MailSender][FinishDeliveryUpdate]")
        Dim command As OleDbCommand = Nothing
        Dim sqlstring As String = String.Empty

        Try
            'データベースコマンドの設定
            command = conn.CreateCommand()
            command.Transaction = tran
            command.CommandType = CommandType.Text

            command.CommandText = String.Format("SELECT COUNT(顧客リストID) AS COUNTVALUE FROM 配信予定リスト WHERE 顧客リストID={0}", _
                item.CustlistId.ToString())
            ' COUNT without GROUP BY always returns one row, so ExecuteScalar gives 0, not
            ' Nothing, for a list with no rows.
            Dim count As Integer = CInt(command.ExecuteScalar())
            If count = 0 Then
                'データベースコマンドの設定

                command.CommandType = CommandType.Text
                command.CommandText = String.Format("UPDATE 配信顧客リスト SET 配信フラグ=2,更新日時=#{0}#,更新者=? WHERE 顧客リストID={1}", _
                    Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo), item.CustlistId.ToString())
                command.Parameters.AddWithValue("@UniqueName", If(SharedParameter.UniqueName, String.Empty))
                '最終更新日時の書き換え
                command.ExecuteNonQuery()
                Return True
            End If
            Return False
        Catch ex As Exception
            Logger.WarnOut("[MailSender][FinishDeliveryUpdate->Catch]", ex)
            Throw ex
        Finally
            If Not command Is Nothing Then
                'データベースコマンドの破棄
                command.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the test-send rows for the item's scenario, step and division. The transaction is
    ''' optional: DoDataUpdate passes one, while DoProc's no-account path runs the delete without
    ''' one.
    ''' </summary>
    Protected Function SendTestDelete(ByRef item As BaseItem, ByRef conn As OleDbConnection, Optional ByRef tran As OleDbTransaction = Nothing) As Boolean
        Logger.DebugOut("[MailSender][SendTestDelete]")
        Dim command As OleDbCommand = Nothing
        Dim sqlstring As String = String.Empty

        Try
            'データベースコマンドの設定
            command = conn.CreateCommand()
            ' A command on a connection with a pending transaction has to carry it, so the
            ' transaction is attached whenever one is given.
            If tran IsNot Nothing Then
                command.Transaction = tran
            End If

            command.CommandType = CommandType.Text
            '削除
            command.CommandText = String.Format("DELETE FROM ステップ送信テスト WHERE シナリオID={0} AND ステップNo={1} AND 分割番号={2}", _
                item.ScenarioId.ToString(), item.StepNo.ToString(), item.DivisionNo.ToString())
            command.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Logger.WarnOut("[MailSender][SendTestDelete->Catch]", ex)
            Throw ex
        Finally
            If Not command Is Nothing Then
                'データベースコマンドの破棄
                command.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes one row per SendItem to the log database, all in one transaction, so either every row
    ''' is written or none is. Called from DoProc's Finally block, so it runs after a cancel as
    ''' well.
    ''' </summary>
    Protected Function SendLogWrite(ByRef items As SendCollection) As Boolean
        Logger.DebugOut("[MailSender][SendLogWrite]")
        Dim connectionStringBuilder As New OleDbConnectionStringBuildHelper()
        Try
            ' The log database lives under the database path set through ApplicationPath and is
            ' opened with the stored password.
            connectionStringBuilder.Database = _databasefilePath & SharedParameter.StepmailLogDatabase
            connectionStringBuilder.Password = SharedParameter.StepmailLogPassword

            connectionStringBuilder.Build(False)

            Dim cmd As OleDbCommand = Nothing
            Dim sqlstring As String = String.Empty

            Using conn As New System.Data.OleDb.OleDbConnection(connectionStringBuilder.ConnectionString)
                Dim trans As OleDbTransaction = Nothing
                Try
                    'データベースをオープンする
                    conn.Open()               'データベースへ接続

                    'トランザクション
                    trans = conn.BeginTransaction()
                    For Each item As SendItem In items
                        ' The log type is the item's AlertLevel as an integer: Info after a
                        ' success, otherwise Warning or Error as set during the run.
                        Dim type As Integer = item.AlertLevel
                        Dim scenario As String = String.Format("{0} - ( {1} )", item.ScenarioName, item.StepNo.ToString())
                        Dim customer As String = String.Empty
                        If item.Test = False Then
                            customer = String.Format("( {0} ) {1}", item.CustNo.ToString(), item.CustName)
                        Else
                            customer = "テスト送信"
                        End If
                        Dim pc As String = String.Empty
                        Dim mobile As String = String.Empty
                        ' The channel is logged as a success if it sent. It is logged as a failure
                        ' if it was sendable, or targeted without a match. Any other channel gets
                        ' ---. For example, a PC-targeted item whose PcSendMatch is False logs a
                        ' PC failure even though no send was attempted.
                        If item.PcSendResult Then
                            pc = "成功"
                        ElseIf item.CanPcSend OrElse (item.IsPcTarget AndAlso item.PcSendMatch = False) Then
                            pc = "失敗"
                        Else
                            pc = "---"
                        End If
                        ' Same rule as the PC column, applied to the mobile fields.
                        If item.MobileSendResult Then
                            mobile = "成功"
                        ElseIf item.CanMobileSend OrElse (item.IsMobileTarget AndAlso item.MobileSendMatch = False) Then
                            mobile = "失敗"
                        Else
                            mobile = "---"
                        End If
                        'データベースコマンドの設定
                        cmd = conn.CreateCommand()

                        cmd.Transaction = trans
                        cmd.CommandType = CommandType.Text
                        '追加　---------------------------------------
                        sqlstring = "INSERT INTO ログ (種類,説明,日時,PC送信,携帯送信,顧客リストID,顧客,顧客番号,氏名,シナリオ,シナリオID,シナリオ名,シリアルNo,ステップNo,分割番号,更新日時,更新者)" & _
                                           " VALUES  ({0},?,#{1}#,'{2}','{3}',{4},?,{5},?,?,{6},?,{7},{8},{9},#{10}#,?)"

                        ' The six ? placeholders bind positionally to the message, customer, name,
                        ' scenario label, scenario name and updater parameters added below, in
                        ' that order.
                        cmd.CommandText = String.Format(sqlstring, type.ToString(), _
                            item.AlertDate.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo), pc, mobile, _
                            item.CustlistId.ToString(), item.CustNo.ToString(), _
                            item.ScenarioId.ToString(), item.SerialNo.ToString(), _
                            item.StepNo.ToString(), item.DivisionNo.ToString(), _
                            Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                        cmd.Parameters.AddWithValue("@AlertMessage", If(item.AlertMessage, String.Empty))
                        cmd.Parameters.AddWithValue("@Customer", If(customer, String.Empty))
                        cmd.Parameters.AddWithValue("@CustName", If(item.CustName, String.Empty))
                        cmd.Parameters.AddWithValue("@Scenario", If(scenario, String.Empty))
                        cmd.Parameters.AddWithValue("@ScenarioName", If(item.ScenarioName, String.Empty))
                        cmd.Parameters.AddWithValue("@UniqueName", If(SharedParameter.UniqueName, String.Empty))
                        cmd.ExecuteNonQuery()       'INSERT
                        'データベースコマンドの破棄
                        cmd.Dispose()
                    Next
                    ' The commit comes after the last row. Any failure before it rolls back the
                    ' whole batch of log rows and rethrows.
                    trans.Commit()
                Catch ex As Exception
                    If Not trans Is Nothing Then
                        trans.Rollback()
                    End If
                    Logger.WarnOut("[MailSender][SendLogWrite->Catch]", ex)
                    Throw ex
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                End Try
            End Using
            Return True

        Catch ex As Exception
            Logger.WarnOut("[MailSender][SendLogWrite->Catch]", ex)
            Throw ex
        Finally
            connectionStringBuilder = Nothing
        End Try
    End Function
End Class
