Imports System.ComponentModel
Imports System.Text
Imports MimeKit

Public Class SchedulerTests

    ''' <summary>
    ''' Runs one scheduling pass synchronously on the folder's Dream database. The pool is passed in
    ''' rather than created, so calls made with the same pool build on each other, and the tests
    ''' rely on that to check repeat passes.
    ''' </summary>
    Private Shared Function Schedule(ByVal folder As String, ByVal pool As ScheduleCollection) As Integer
        Using scheduler As New StepScheduler
            scheduler.ConnectionString = TestData.ConnectionString(TestData.Dream(folder))
            scheduler.WorkList = pool
            ' A fresh worker with no pending cancel and an empty DoWorkEventArgs lets DoProc run
            ' to the end on the calling thread. Its integer result is the count the tests assert
            ' on.
            Return scheduler.DoProc(New BackgroundWorker With {.WorkerSupportsCancellation = True}, New DoWorkEventArgs(Nothing))
        End Using
    End Function

    <Fact>
    Public Sub DueStepsAndTestRequestsArePooledOnceAndDroppedWhenNoLongerDue()
        Dim folder As String = TestData.NewFolder()
        Dim dream As String = TestData.Dream(folder)
        TestData.AddExample(folder, 25)
        ' Stamp writes the time with the invariant culture, so the stored text does not depend on
        ' the machine's date settings.
        TestData.Execute(dream, "UPDATE 配信予定リスト SET 送信日時=? WHERE 顧客リストID=2 AND ステップNo=1", TestData.Stamp(Date.Now.AddDays(-3)))
        ' Every step 2 row moves to tomorrow, so only step 1 rows and the test request below can
        ' be due.
        TestData.Execute(dream, "UPDATE 配信予定リスト SET 送信日時=? WHERE ステップNo=2", TestData.Stamp(Date.Today.AddDays(1)))
        TestData.Execute(dream, "INSERT INTO 配信顧客リスト (顧客リストID,顧客番号,シナリオID,配信フラグ) VALUES (3,102,1,0)")
        ' Lists 3 and 4 are both given a due step 1 row below, yet neither is expected in the
        ' pool. List 3 has 配信フラグ 0 and list 4 has 削除フラグ 1.
        TestData.Execute(dream, "INSERT INTO 配信顧客リスト (顧客リストID,顧客番号,シナリオID,配信フラグ,削除フラグ) VALUES (4,102,1,1,1)")
        TestData.Execute(dream, "INSERT INTO 配信予定リスト (顧客リストID,シリアルNo,ステップNo,送信日時) VALUES (3,3,1,?),(4,4,1,?)", TestData.Stamp(Date.Now.AddDays(-1)), TestData.Stamp(Date.Now.AddDays(-1)))
        TestData.Execute(dream, "INSERT INTO ステップ送信テスト (シナリオID,ステップNo,分割番号) VALUES (1,2,0)")

        Dim pool As New ScheduleCollection
        ' The three expected entries are list 1 step 1, list 2 step 1 and the test request for
        ' scenario 1 step 2. The second pass over unchanged data must still give 3, so repeating a
        ' pass adds no duplicates.
        Assert.Equal(3, Schedule(folder, pool))
        Assert.Equal(3, Schedule(folder, pool))
        Dim due As ScheduleItem = pool.FindKey(1, 1)
        Assert.Equal({101L, 1L, 1L}, {due.CustNo, due.ScenarioId, due.AccountNo})
        Assert.Equal("来店お礼", due.ScenarioName)
        Assert.NotNull(pool.FindKey(2, 1))
        Assert.True(pool.FindTestKey(1, 2).Test)

        ' Removing the request makes it no longer due, so the next pass with the same pool drops
        ' it and the count falls to 2.
        TestData.Execute(dream, "DELETE FROM ステップ送信テスト")
        Assert.Equal(2, Schedule(folder, pool))
        Assert.Null(pool.FindTestKey(1, 2))
    End Sub

    <Fact>
    Public Sub DeliveryPassMailsEachStepStoresItAndMovesTheSchedule()
        Dim folder As String = TestData.NewFolder()
        Dim dream As String = TestData.Dream(folder)
        ' The Company value ends up in the mail body (see the first expected line below). The file
        ' is written as Shift_JIS, the encoding the test uses for every ini file it writes.
        File.WriteAllText(folder & "B_system/B_SysCfg.ini", "[Printer]" & vbCrLf & "Company=テスト不動産" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        Using server As New SmtpTestServer
            TestData.AddExample(folder, server.Port)
            Dim late As Date = Date.Now.AddDays(-2)
            ' The original step 2 time is kept so that its move can be checked after sending.
            Dim nextStep As Date = CDate(TestData.Execute(dream, "SELECT 送信日時 FROM 配信予定リスト WHERE 顧客リストID=1 AND ステップNo=2"))
            TestData.Execute(dream, "UPDATE 配信予定リスト SET 送信日時=? WHERE 顧客リストID=1 AND ステップNo=1", TestData.Stamp(late))
            ' With its step 2 row gone, list 2 has nothing after step 1, which is why its 配信フラグ is
            ' expected to become 2 while list 1 stays at 1.
            TestData.Execute(dream, "DELETE FROM 配信予定リスト WHERE 顧客リストID=2 AND ステップNo=2")
            TestData.Execute(dream, "INSERT INTO ステップ送信テスト (シナリオID,ステップNo,分割番号) VALUES (1,1,1)")
            TestData.Execute(TestData.Mail(folder), "INSERT INTO メールアカウントマスタ SELECT 番号,1,'支店係','branch@example.jp',アカウント名,パスワード,POP3,POP3ポート番号," &
                             "SMTP認証アカウント,SMTP認証パスワード,SMTP,SMTPポート番号,SMTP認証,サーバーにコピー,保管日数,タイムアウト FROM メールアカウントマスタ WHERE 番号=1")
            ' NewUpDate=7 together with property 3, registered three days ago and published, makes
            ' the %新着全物件数% placeholder added to step 1 give "新着 1 件".
            File.WriteAllText(folder & "B_system/B_SysHp.ini", "[Homepage]" & vbCrLf & "NewUpDate=7" & vbCrLf, Encoding.GetEncoding("shift_jis"))
            TestData.Execute(dream, "INSERT INTO B_物件 (物件番号,物件分類,HP公開,登録日,公開オプション,元付業者No,客付業者No) VALUES (3,0,1,?,0,0,0)", Date.Today.AddDays(-3).ToString("yy/MM/dd", Globalization.CultureInfo.InvariantCulture))
            TestData.Execute(dream, "UPDATE ステップ SET PC本文=PC本文 || '新着 [[ %新着全物件数% ]] 件' WHERE シナリオID=1 AND ステップNo=1")
            dreamLog.ApplicationPath = folder
            ' These are shared settings that outlive this test, which is why BccAddress is cleared
            ' again after sending.
            SystemParameter.SendInterval = 0
            SystemParameter.AutoReturn = 20
            SystemParameter.BccAddress = "bcc@example.jp"

            Dim pool As New ScheduleCollection
            ' The three due entries are list 1 step 1, list 2 step 1 and the test request for
            ' scenario 1 step 1.
            Assert.Equal(3, Schedule(folder, pool))
            Using sender As New MailSender
                ' A cancel already pending on the first pass ends it cleanly and sends nothing.
                Dim cancelled As New BackgroundWorker With {.WorkerSupportsCancellation = True}
                cancelled.CancelAsync()
                Dim args As New DoWorkEventArgs(Nothing)
                sender.ApplicationPath = folder
                sender.WorkList = pool
                Assert.False(sender.DoProc(cancelled, args))
                Assert.True(args.Cancel)
            End Using
            Using sender As New MailSender
                sender.DreamConnectionString = TestData.ConnectionString(dream)
                sender.MailConnectionString = TestData.ConnectionString(TestData.Mail(folder))
                sender.ApplicationPath = folder
                sender.WorkList = pool
                Assert.True(sender.DoProc(New BackgroundWorker With {.WorkerSupportsCancellation = True}, New DoWorkEventArgs(Nothing)))
            End Using
            SystemParameter.BccAddress = String.Empty

            ' Each raw DATA text is parsed with MimeKit. ASCII is enough because the test server
            ' reads the connection as ASCII.
            Dim mails As List(Of MimeMessage) = server.Messages.Select(Function(m) MimeMessage.Load(New MemoryStream(Encoding.ASCII.GetBytes(m.Data)))).ToList()
            Assert.Equal(5, mails.Count)
            Dim taro As MimeMessage = mails.Single(Function(m) m.To.Count = 2)
            Assert.Equal("山田 太郎 様 ご来店ありがとうございました", taro.Subject)
            Assert.Equal("ステップ配信係", taro.From.Mailboxes.Single().Name)
            Assert.Equal("step@example.jp", taro.ReplyTo.Mailboxes.Single().Address)
            Assert.Equal("iso-2022-jp", taro.Body.ContentType.Charset.ToLowerInvariant())
            ' Line ends are normalised to LF before the body is split, so the check does not
            ' depend on how the body was wrapped.
            Assert.Equal({"テスト不動産 です。テスト 物件 3 件", "をご用意しています。新着 1 件"}, taro.TextBody.Replace(vbCr, "").TrimEnd().Split(CChar(vbLf)))
            Assert.Contains(server.Messages, Function(m) m.Recipients.Contains("<bcc@example.jp>"))
            Assert.Equal(2, mails.Where(Function(m) m.Subject.StartsWith(SharedParameter.TestTitle)).Count())
            Assert.StartsWith(SharedParameter.TestMessage, mails.First(Function(m) m.Subject.StartsWith(SharedParameter.TestTitle)).TextBody.Replace(vbCr, "").Replace(vbLf, ""))
            ' The division 1 test request is sent with division 1's account.
            Assert.Equal("branch@example.jp", mails.First(Function(m) m.Subject.StartsWith(SharedParameter.TestTitle)).From.Mailboxes.Single().Address)

            ' The sent-folder .eml files, the メールフォルダ rows, the log database and the monthly log
            ' line all agree on three sends.
            Assert.Equal(3, Directory.GetFiles(folder & "B_mail/送信済フォルダ", "*.eml").Length)
            Assert.Equal(3L, CLng(TestData.Execute(TestData.Mail(folder), "SELECT COUNT(*) FROM メールフォルダ")))
            Assert.Equal(2L, CLng(TestData.Execute(dream, "SELECT COUNT(*) FROM 配信履歴リスト WHERE PCGUID<>''")))
            ' Only list 1 step 2 is left: both step 1 rows are gone, and list 2's step 2 row was
            ' deleted before sending.
            Assert.Equal(1L, CLng(TestData.Execute(dream, "SELECT COUNT(*) FROM 配信予定リスト")))
            ' Step 1 went out two days after it was due, and step 2 is expected exactly two days
            ' later than its stored time.
            Assert.Equal(nextStep.AddDays(2), CDate(TestData.Execute(dream, "SELECT 送信日時 FROM 配信予定リスト WHERE 顧客リストID=1 AND ステップNo=2")))
            Assert.Equal({1L, 2L}, {CLng(TestData.Execute(dream, "SELECT 配信フラグ FROM 配信顧客リスト WHERE 顧客リストID=1")), CLng(TestData.Execute(dream, "SELECT 配信フラグ FROM 配信顧客リスト WHERE 顧客リストID=2"))})
            Assert.Equal(0L, CLng(TestData.Execute(dream, "SELECT COUNT(*) FROM ステップ送信テスト")))
            Assert.Equal(3L, CLng(TestData.Execute(folder & "B_db/StepmailLogDB.mdb", "SELECT COUNT(*) FROM ログ WHERE PC送信='成功'")))
            ' The monthly host log file is queried with SQL like a database.
            Assert.Equal(1L, CLng(TestData.Execute(folder & "B_log/B_2000-" & Date.Now.ToString("yyyyMM") & ".log", "SELECT COUNT(*) FROM LogData WHERE Func02='送信数 3 件 ( 成功 3 件 失敗 0 件 )'")))
            ' A fresh pool finds nothing due, because the only remaining row, list 1 step 2, is
            ' still in the future.
            Assert.Equal(0, Schedule(folder, New ScheduleCollection))
        End Using
    End Sub

End Class
