''' <summary>
''' Checks the main form's log history and the fixed-key converter against databases that TestData
''' builds in a fresh folder. The first test puts four log rows around midnight and moves the form's
''' date pickers. It checks that ReadLog takes whole days, lists newest first and ignores the range
''' when asked, and that DeleteLog removes only the selected days. The second test fills the
''' property and fixed-key master tables and checks one ReplaceKey call. That call mixes count
''' queries, arithmetic, nested text keys, built-in counts and an undefined key.
''' </summary>
Public Class HistoryAndKeyTests

    <Fact>
    Public Sub HistoryReadsAndDeletesWholeDaysOfTheLog()
        Dim folder As String = TestData.NewFolder()
        Dim logDatabase As String = folder & "B_db/StepmailLogDB.mdb"
        ' Each row is (kind, time): kind 3 at 10:00 three days ago, kind 2 thirty seconds before
        ' today began (yesterday 23:59:30), and two kind 1 rows at today 00:00 and 12:00. The two
        ' rows on either side of midnight test where a day begins and ends.
        For Each row As Object() In {New Object() {3, Date.Today.AddDays(-3).AddHours(10)}, New Object() {2, Date.Today.AddSeconds(-30)},
                                      New Object() {1, Date.Today}, New Object() {1, Date.Today.AddHours(12)}}
            TestData.Execute(logDatabase, "INSERT INTO ログ (種類,説明,日時) VALUES (?,'x',?)", row(0), TestData.Stamp(CDate(row(1))))
        Next

        Using form As New TestMainForm(folder)
            form.startDTPicker.Value = Date.Today.AddDays(-1)
            form.lastDTPicker.Value = Date.Today.AddDays(-1)
            ' With start and end both on yesterday, only the 23:59:30 row comes back. The end day
            ' is taken whole, and today 00:00 already falls outside it.
            Assert.Equal({2}, form.ReadLog().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("種類"))))

            form.lastDTPicker.Value = Date.Today
            ' Yesterday through today gives the three newer rows. The first of them is today
            ' 12:00, which shows the list is newest first.
            Dim found As DataTable = form.ReadLog()
            Assert.Equal(3, found.Rows.Count)
            Assert.Equal(Date.Today.AddHours(12), CDate(found.Rows(0)("日時")))
            ' ReadLog(True) ignores the pickers and returns every row.
            Assert.Equal(4, form.ReadLog(True).Rows.Count)
            form.ShowLog(form.ReadLog(True))
            ' ShowLog shows kind 1 as 情報, 2 as 注意 and 3 as エラー, still newest first.
            Assert.Equal({"情報", "情報", "注意", "エラー"}, form.logDataGridView.Rows.Cast(Of Windows.Forms.DataGridViewRow)().Select(Function(r) CStr(r.Cells("種類").FormattedValue)))

            ' DeleteLog removes the rows of the selected range, yesterday through today. Only the
            ' kind 3 row from three days ago is left.
            Assert.True(form.DeleteLog())
            Assert.Equal({3}, form.ReadLog(True).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("種類"))))

            ' The end is moved first, so the start is never later than the end between the two
            ' steps. A range wholly in the future finds nothing.
            form.lastDTPicker.Value = Date.Today.AddDays(5)
            form.startDTPicker.Value = Date.Today.AddDays(5)
            Assert.Equal(0, form.ReadLog().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FixedKeysResolveCountsAndMasterKeysOfEachMode()
        Dim folder As String = TestData.NewFolder()
        Dim dream As String = TestData.Dream(folder)
        ' Properties 1 and 2 have 物件分類 0 and property 3 has 2. Properties 1 and 3 have HP公開=1.
        TestData.Execute(dream, "INSERT INTO B_物件 (物件番号,物件分類,HP公開,登録日,公開オプション) VALUES (1,0,1,'',0),(2,0,0,'',2),(3,2,1,'',0)")
        ' As the expected string shows, a mode 0 key holds a SELECT whose row count replaces the
        ' key. A mode 1 key holds arithmetic with full-width ＋ and － over other keys. A mode 2 key
        ' holds text whose own keys are replaced in turn.
        TestData.Execute(dream, "INSERT INTO 固定キーマスタ (固定キー,モード,固定キー定義) VALUES (?,0,?),(?,0,?),(?,1,?),(?,2,?)",
                         "[[ %空き検索% ]]", "SELECT * FROM B_物件 WHERE 物件分類=0 ORDER BY 物件番号",
                         "[[ %売買検索% ]]", "SELECT * FROM B_物件 WHERE 物件分類=2",
                         "[[ %計算% ]]", "[[ %空き検索% ]]　＋　5　－　[[ %空き検索% ]]　＋　10",
                         "[[ %署名% ]]", "[[ %会社名% ]] 全[[ %全物件数% ]]件 [[ %計算% ]]")

        ' The program's own OleDb stand-in (System.Data's is ambiguous from here).
        Using conn As Common.DbConnection = CType(Activator.CreateInstance(GetType(FixedKeyConverter).Assembly.GetType("System.Data.OleDb.OleDbConnection"), TestData.ConnectionString(dream)), Common.DbConnection)
            conn.Open()
            Using converter As New FixedKeyConverter With {.Connection = conn, .Company = "テスト不動産"}
                ' Worked through: 空き検索 counts 2 rows and 売買検索 counts 1. 計算 is 2 + 5 - 2 + 10 = 15.
                ' 署名 becomes Company, then 全物件数 3 (all three rows), then 計算 15 again. HP公開数 2
                ' matches the two HP公開=1 rows. An undefined key stays as written.
                Assert.Equal("空き2 売買1 計15 成約1 HP2 テスト不動産 全3件 15 [[ %無い% ]]",
                             converter.ReplaceKey("空き[[ %空き検索% ]] 売買[[ %売買検索% ]] 計[[ %計算% ]] 成約[[ %成約物件数% ]] HP[[ %HP公開数% ]] [[ %署名% ]] [[ %無い% ]]"))
            End Using
        End Using
    End Sub

End Class
