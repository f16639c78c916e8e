Imports System.Text
Imports System.Windows.Forms
Imports RL3.Utilities

Public Class ParameterAndLockTests

    <Fact>
    Public Sub ReadTakesTheStepSettingsAndItsDefaultsForMissingKeys()
        ' The ini is written under the startup folder, where SystemParameter.Read finds it, and
        ' the folder is deleted in the Finally.
        Dim folder As String = Path.Combine(Application.StartupPath, "B_system")
        Directory.CreateDirectory(folder)
        Dim ini As String = Path.Combine(folder, "B_SysStep.ini")
        Dim sjis As Encoding = Encoding.GetEncoding("shift_jis")
        Try
            ' The file is Shift_JIS. BccAddress has spaces around it, which Read drops, and
            ' DebugMonitor=1 counts as True.
            File.WriteAllText(ini, "[Property]" & vbCrLf & "ScheduleInterval=5" & vbCrLf & "SendInterval=3" & vbCrLf &
                              "AutoReturn=40" & vbCrLf & "BccAddress= bcc@example.jp " & vbCrLf & "DebugMonitor=1" & vbCrLf, sjis)
            SystemParameter.Read()
            Assert.Equal({5, 3, 40}, {SystemParameter.ScheduleInterval, SystemParameter.SendInterval, SystemParameter.AutoReturn})
            Assert.Equal("bcc@example.jp", SystemParameter.BccAddress)
            Assert.True(SystemParameter.DebugMonitor)
            ' Turning DebugMonitor on also lowers the shared Logger.LogOutLevel to DEBUG, so the
            ' Finally puts it back to INFO for the other tests.
            Assert.Equal(Logger.LEVEL.DEBUG, Logger.LogOutLevel)

            ' Only ScheduleInterval is given, so the rest fall back to their defaults:
            ' SendInterval 1, AutoReturn 75, an empty BccAddress and DebugMonitor off. Nothing
            ' lingers from the previous Read.
            File.WriteAllText(ini, "[Property]" & vbCrLf & "ScheduleInterval=7" & vbCrLf, sjis)
            SystemParameter.Read()
            Assert.Equal({7, 1, 75}, {SystemParameter.ScheduleInterval, SystemParameter.SendInterval, SystemParameter.AutoReturn})
            Assert.Equal(String.Empty, SystemParameter.BccAddress)
            Assert.False(SystemParameter.DebugMonitor)
        Finally
            Directory.Delete(folder, True)
            Logger.LogOutLevel = Logger.LEVEL.INFO
        End Try
    End Sub

    <Fact>
    Public Sub DebugMonitorShowsLoopAndLogMessagesOnlyWhenSet()
        Using form As New TestMainForm(TestData.NewFolder())
            ' With DebugMonitor off, a loop message does not open the monitor window.
            SystemParameter.DebugMonitor = False
            form.Monitor(" Thread Loop Start...")
            Assert.False(form.MonitorWindow.Visible)

            SystemParameter.DebugMonitor = True
            form.Log(Logger.LEVEL.DEBUG, "debug line")
            form.Log(Logger.LEVEL.WARN, "warn line")
            ' Once DebugMonitor is on, logging opens the window. The loop message sent while it
            ' was off was still kept, first in mainListBox, with text before it.
            Assert.True(form.MonitorWindow.Visible)
            Assert.EndsWith(" Thread Loop Start...", CStr(form.MonitorWindow.mainListBox.Items(0)))
            ' subListBox gets only the WARN line, as the bare message; the DEBUG line is not
            ' listed there.
            Assert.Equal({"warn line"}, form.MonitorWindow.subListBox.Items.Cast(Of String)())
            form.MonitorWindow.Close()
        End Using
        ' DebugMonitor is shared, so it is reset for the other tests.
        SystemParameter.DebugMonitor = False
    End Sub

    <Fact>
    Public Sub LockIsTakenWhenFreeStaleOrOwnAndRefusedWhileAnotherHoldsIt()
        Dim lockFile As String = Path.GetTempFileName()
        ' GetTempFileName creates the file, so it is deleted to start with no lock file at all.
        File.Delete(lockFile)
        Using first As New FileChecker(lockFile, "PC-A"), second As New FileChecker(lockFile, "PC-B"), restarted As New FileChecker(lockFile, "PC-A")
            ' first takes the free lock as PC-A. second (PC-B) is refused while PC-A's lock is
            ' fresh. restarted, a new checker with the same name PC-A, gets it because the lock
            ' names its own machine.
            Assert.True(first.CheckedOwnership(True))
            Assert.False(second.CheckedOwnership(True))
            Assert.True(restarted.CheckedOwnership(True))
            Assert.True(restarted.Reserved())

            ' The lock is rewritten by hand as time, machine and a new GUID, with a time five
            ' minutes old. A lock that old is stale, so PC-B takes it over, and PC-A's first
            ' checker is then refused.
            File.WriteAllLines(lockFile, {Date.Now.AddMinutes(-5).ToString("yyyy/MM/dd HH:mm:ss"), "PC-A", Guid.NewGuid().ToString()}, Encoding.GetEncoding("shift_jis"))
            Assert.True(second.CheckedOwnership(True))
            Assert.True(second.Reserved())
            Assert.False(first.CheckedOwnership(True))
        End Using
        File.Delete(lockFile)
    End Sub

    <Fact>
    Public Sub HostNoticeIsReadOnceWhenFreshAndDroppedWhenStale()
        Dim folder As String = TestData.NewFolder()
        Dim notice As String = folder & "stepmail_appmsg"
        Using form As New TestMainForm(folder)
            ' ReadNotice returns a posted notice once and deletes its file, so a second read gives
            ' an empty string.
            HostFolder.PostNotice(folder, "mod process pause request.")
            Assert.Equal("mod process pause request.", form.ReadNotice())
            Assert.False(File.Exists(notice))
            Assert.Equal(String.Empty, form.ReadNotice())

            ' A notice written by hand as time, sender, GUID and message, with a time 90 seconds
            ' old, is stale. ReadNotice returns empty for it and still deletes the file.
            File.WriteAllLines(notice, {Date.Now.AddSeconds(-90).ToString("yyyy/MM/dd HH:mm:ss"), "host", Guid.NewGuid().ToString(), "mod exit request."}, Encoding.GetEncoding("shift_jis"))
            Assert.Equal(String.Empty, form.ReadNotice())
            Assert.False(File.Exists(notice))
        End Using
    End Sub

End Class
