Imports System.ComponentModel
Imports System.Data.OleDb
Imports RL3.Utilities

''' <summary>
''' Runs one schedule pass on a BackgroundWorker thread. It reads the steps due up to the end of the
''' current hour, and older unsent ones, and the test requests into WorkList. ConnectionString and
''' WorkList must be set before DoProc.
''' </summary>
Public Class StepScheduler
    Implements IDisposable

    Private disposedValue As Boolean

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' _worker and _event are kept from the current DoProc call, so every cancellation check in the
    ''' loops can set Cancel on that call's event data.
    ''' </summary>
    Protected _worker As BackgroundWorker = Nothing
    Protected _event As System.ComponentModel.DoWorkEventArgs = Nothing
    Protected _connectionString As String = String.Empty
    Protected _workList As ScheduleCollection = Nothing

    ''' <summary>
    ''' It must be set before DoProc, because DoProc opens its connection with this string.
    ''' </summary>
    Public WriteOnly Property ConnectionString() As String
        Set(ByVal value As String)
            _connectionString = value
        End Set
    End Property

    ''' <summary>
    ''' The same collection is kept from one pass to the next and updated in place; DoProc fails if
    ''' it is still Nothing.
    ''' </summary>
    Public Property WorkList() As ScheduleCollection
        Get
            Return _workList
        End Get
        Set(ByVal Value As ScheduleCollection)
            _workList = Value
        End Set
    End Property

    ''' <summary>
    ''' Items found again keep their place; items no longer due are dropped through Flag. Returns the
    ''' number of items in WorkList, so more than 0 means sending is ready.
    ''' </summary>
    Public Function DoProc(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) As Integer
        Logger.DebugOut("[StepScheduler][DoProc]")
        ' sender must be the BackgroundWorker that raised DoWork; anything else makes CType throw
        ' before any work is done.
        _worker = CType(sender, BackgroundWorker)
        _event = e

        ' A cancelled pass returns 0 with e.Cancel set, so the caller must look at e.Cancel rather
        ' than read 0 as "nothing is due".
        If _worker.CancellationPending Then
            _event.Cancel = True
            Return 0
        End If

        Using conn As New OleDbConnection(_connectionString)
            Try
                conn.Open()

                ' Rows read below set Flag True, and RemoveFlag runs only after both queries. A
                ' Return on cancellation skips RemoveFlag, leaving the list with flags only partly
                ' refreshed.
                _workList.ResetFlag()

                '本日 HH:00 ～ HH:59 に送信予定のデータ、および過去の未送信データ
                Dim sqlstring As String = "SELECT Q_配信顧客予定.顧客リストID,Q_配信顧客予定.顧客番号,Q_配信顧客予定.分割番号," & _
                    "Q_配信顧客予定.シナリオID,Q_シナリオステップ.シナリオ名,Q_シナリオステップ.メールアカウント番号," & _
                    "Q_配信顧客予定.ステップNo,Q_配信顧客予定.送信日時 FROM Q_配信顧客予定 INNER JOIN Q_シナリオステップ" & _
                    " ON (Q_配信顧客予定.ステップNo=Q_シナリオステップ.ステップNo) AND (Q_配信顧客予定.シナリオID=Q_シナリオステップ.シナリオID)" & _
                    " WHERE Q_シナリオステップ.シナリオ配信フラグ=True AND Q_シナリオステップ.シナリオ削除フラグ=False AND Q_シナリオステップ.ステップ削除フラグ=False AND" & _
                    " Q_配信顧客予定.顧客配信フラグ=1 AND Q_配信顧客予定.顧客削除フラグ=False AND Q_配信顧客予定.送信日時<?" & _
                    " ORDER BY Q_配信顧客予定.送信日時 ASC"
                ' This is midnight today plus the current hour plus one. At 14:25 it gives today
                ' 15:00, so "送信日時<?" takes everything up to 14:59:59, including older unsent rows.
                ' At 23:10 it gives next midnight.
                Dim hourEnd As Date = Date.Today.AddHours(Date.Now.Hour + 1)
                ' All rows are loaded into a DataTable before the loop, so a cancellation can only
                ' stop the loop between rows, not the query.
                For Each row As DataRow In SelectRows(sqlstring, conn, hourEnd).Rows
                    If _worker.CancellationPending Then
                        _event.Cancel = True
                        Return 0
                    End If
                    ' Customer items are keyed by customer-list ID and step number. An item found
                    ' again keeps its place in WorkList, and only its other fields are refreshed.
                    Dim item As ScheduleItem = _workList.FindKey(CLng(row("顧客リストID")), CLng(row("ステップNo")))
                    If item Is Nothing Then
                        item = New ScheduleItem
                        item.CustlistId = CLng(row("顧客リストID"))
                        item.StepNo = CLng(row("ステップNo"))
                        _workList.Add(item)
                    End If
                    ' CLng and CDate throw on a DBNull column, which ends the pass in the Catch
                    ' below.
                    item.CustNo = CLng(row("顧客番号"))
                    item.DivisionNo = CLng(row("分割番号"))
                    item.ScenarioId = CLng(row("シナリオID"))
                    item.ScenarioName = row("シナリオ名").ToString()
                    item.AccountNo = CLng(row("メールアカウント番号"))
                    item.SendDate = CDate(row("送信日時"))
                    item.Flag = True
                Next

                'ステップ送信テスト
                sqlstring = "SELECT ステップ送信テスト.シナリオID,ステップ送信テスト.ステップNo,ステップ送信テスト.分割番号," & _
                    "Q_シナリオステップ.シナリオ名,Q_シナリオステップ.メールアカウント番号 FROM ステップ送信テスト LEFT JOIN Q_シナリオステップ" & _
                    " ON (ステップ送信テスト.ステップNo=Q_シナリオステップ.ステップNo) AND (ステップ送信テスト.シナリオID=Q_シナリオステップ.シナリオID)"
                ' Passing Nothing adds no parameter; this query has no "?" mark to bind.
                For Each row As DataRow In SelectRows(sqlstring, conn, Nothing).Rows
                    If _worker.CancellationPending Then
                        _event.Cancel = True
                        Return 0
                    End If
                    ' Test items are found by scenario ID and step number through FindTestKey,
                    ' apart from customer items, and Test is set only when the item is created.
                    Dim item As ScheduleItem = _workList.FindTestKey(CLng(row("シナリオID")), CLng(row("ステップNo")))
                    If item Is Nothing Then
                        item = New ScheduleItem
                        item.ScenarioId = CLng(row("シナリオID"))
                        item.StepNo = CLng(row("ステップNo"))
                        item.Test = True
                        _workList.Add(item)
                    End If
                    item.DivisionNo = CLng(row("分割番号"))
                    ' Through the LEFT JOIN a test step missing from Q_シナリオステップ gives DBNull here,
                    ' which ToString turns into an empty name, and its account becomes 0 on the
                    ' next line.
                    item.ScenarioName = row("シナリオ名").ToString()
                    item.AccountNo = If(IsDBNull(row("メールアカウント番号")), 0, CLng(row("メールアカウント番号")))
                    item.Flag = True
                Next

                _workList.RemoveFlag()
                Logger.DebugOut("[StepScheduler][DoProc]WorkList.Count=" & _workList.Count.ToString())

                ' The count includes test items as well as customer items.
                Return _workList.Count
            Catch ex As Exception
                ' The error is logged and thrown on to the worker, and the Using block closes the
                ' connection either way.
                Logger.WarnOut("[StepScheduler][DoProc->Catch]", ex)
                Throw ex
            End Try
        End Using
    End Function

    Protected Function SelectRows(ByVal sqlstring As String, ByVal conn As OleDbConnection, ByVal untilDate As Object) As DataTable
        Dim dt As New DataTable
        Using da As New OleDbDataAdapter(sqlstring, conn)
            If untilDate IsNot Nothing Then
                da.SelectCommand.Parameters.Add("@untilDate", OleDbType.Date).Value = untilDate
            End If
            da.Fill(dt)
        End Using
        Return dt
    End Function

End Class
