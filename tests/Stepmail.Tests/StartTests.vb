Imports System.Diagnostics
Imports System.Text

''' <summary>
''' Runs Stepmail.exe as a user does, in a data folder laid out by the host stand-in, under the
''' display that xvfb-run gives the test run.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Copies each .dll, plus every file whose name starts with Stepmail.exe, from the test output
    ''' into a fresh data folder so the program runs from there.
    ''' </summary>
    Private Shared Function Install() As String
        Dim folder As String = TestData.NewFolder()
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If file.EndsWith(".dll") OrElse Path.GetFileName(file).StartsWith("Stepmail.exe") Then
                System.IO.File.Copy(file, folder & Path.GetFileName(file))
            End If
        Next
        Return folder
    End Function

    Private Shared Function Start(ByVal folder As String, ByVal ParamArray args As String()) As Process
        ' Arguments are joined with single spaces and no quoting, so an argument must not contain
        ' a space.
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {folder & "Stepmail.exe"}.Concat(args))) With {.UseShellExecute = False, .WorkingDirectory = folder}
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Polls every 250 ms. Because the check comes before the time test, the condition is always
    ''' tried at least once, even when seconds is 0.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(250)
        Loop While watch.Elapsed.TotalSeconds < seconds
        Return False
    End Function

    Private Shared Function HostLog(ByVal folder As String, ByVal pattern As String) As Boolean
        ' The pattern goes to SQL LIKE, so % matches any run of text in Func02.
        Return CLng(TestData.Execute(folder & "B_log/B_2000-" & Date.Now.ToString("yyyyMM") & ".log", "SELECT COUNT(*) FROM LogData WHERE Func02 LIKE ?", pattern)) > 0
    End Function

    <Fact>
    Public Sub WithoutAValidArgumentTheErrorBoxShowsAndTheProgramEnds()
        Dim folder As String = Install()
        ' Runs once with no arguments and once with an unknown one; both must show the error box.
        For Each args As String() In {New String() {}, New String() {"-x"}}
            Using program As Process = Start(folder, args)
                ' Waits until xdotool finds any visible named window, which is taken as the error
                ' box; the Return key then dismisses it.
                Assert.True(WaitFor(Function() Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name .") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd() <> "", 30))
                Process.Start("xdotool", "key Return").WaitForExit()
                Assert.True(program.WaitForExit(20000))
                Assert.Equal(0, program.ExitCode)
            End Using
        Next
        ' A rejected start must not write a Stepmail_*.log file.
        Assert.Empty(Directory.GetFiles(folder, "Stepmail_*.log"))
    End Sub

    <Fact>
    Public Sub StartedProgramFollowsHostNoticesAndSendsATestRequest()
        Dim folder As String = Install()
        ' A one-unit schedule interval and no send interval keep passes quick enough for the waits
        ' below.
        File.WriteAllText(folder & "B_system/B_SysStep.ini", "[Property]" & vbCrLf & "ScheduleInterval=1" & vbCrLf & "SendInterval=0" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        Using server As New SmtpTestServer, program As Process = Start(folder, "-SA")
            TestData.AddExample(folder, server.Port)
            ' Clearing the schedule means the only mail can come from the test request inserted
            ' later.
            TestData.Execute(TestData.Dream(folder), "DELETE FROM 配信予定リスト")
            ' Startup is confirmed by the host log entry together with the stepmail_locked file.
            Assert.True(WaitFor(Function() HostLog(folder, "起動") AndAlso File.Exists(folder & "stepmail_locked"), 60))

            HostFolder.PostNotice(folder, "mod process pause request.")
            Assert.True(WaitFor(Function() HostLog(folder, "配信スケジュール監視を停止%"), 30))
            Assert.Single(Directory.GetFiles(folder, "Stepmail_" & Date.Today.ToString("yyyy_MM_dd") & ".log"))
            TestData.Execute(TestData.Dream(folder), "INSERT INTO ステップ送信テスト (シナリオID,ステップNo,分割番号) VALUES (1,1,0)")
            ' Four seconds covers several schedule intervals, so an empty server shows the pause
            ' is holding.
            Threading.Thread.Sleep(4000)
            Assert.Empty(server.Messages)

            HostFolder.PostNotice(folder, "mod process start request.")
            ' After the resume, the one test request must produce two messages and then be
            ' removed.
            Assert.True(WaitFor(Function() server.Messages.Count = 2 AndAlso CLng(TestData.Execute(TestData.Dream(folder), "SELECT COUNT(*) FROM ステップ送信テスト")) = 0, 60))
            Assert.True(WaitFor(Function() File.Exists(folder & "stepmail_modmsg") AndAlso File.ReadAllText(folder & "stepmail_modmsg").Contains("app stepmail refresh."), 30))

            HostFolder.PostNotice(folder, "mod exit request.")
            Assert.True(program.WaitForExit(60000))
            Assert.True(HostLog(folder, "終了(%終了通知)"))
            ' The lock file must be gone once the program has exited on the exit notice.
            Assert.False(File.Exists(folder & "stepmail_locked"))
        End Using
    End Sub

End Class
