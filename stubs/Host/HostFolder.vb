' Plain stand-in for the host application's side: lays out a data folder as the host does (its databases from
' the schema, this month's log database, default ini files) and posts the host's notices to Stepmail.
'   mono Host.exe layout <folder>
'   mono Host.exe notice <folder> "<message>"
Public Class HostFolder

    Private Shared ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("shift_jis")

    Public Shared Function Main(ByVal args As String()) As Integer
        If args.Length = 2 AndAlso args(0) = "layout" Then
            Layout(args(1))
        ElseIf args.Length = 3 AndAlso args(0) = "notice" Then
            PostNotice(args(1), args(2))
        Else
            Console.Error.WriteLine("usage: Host.exe layout <folder> | notice <folder> ""<message>""")
            Return 1
        End If
        Return 0
    End Function

    Public Shared Sub Layout(ByVal folder As String)
        CreateDatabase(Path.Combine(folder, "B_db", "B6ProDB.mdb"), "B6ProDB.sql")
        CreateDatabase(Path.Combine(folder, "B_db", "B6ProMailDB.mdb"), "B6ProMailDB.sql")
        CreateDatabase(Path.Combine(folder, "B_db", "StepmailLogDB.mdb"), "StepmailLogDB.sql")
        CreateDatabase(Path.Combine(folder, "B_log", "B_2000-" & Date.Now.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture) & ".log"), "HostLog.sql")
        Dim system As String = Path.Combine(folder, "B_system")
        Directory.CreateDirectory(system)
        File.WriteAllText(Path.Combine(system, "B_SysStep.ini"), "[Property]" & vbCrLf & "ScheduleInterval=60" & vbCrLf & "SendInterval=1" & vbCrLf &
                          "AutoReturn=75" & vbCrLf & "BccAddress=" & vbCrLf & "DebugMonitor=0" & vbCrLf, ShiftJis)
        File.WriteAllText(Path.Combine(system, "B_SysCfg.ini"), "[Printer]" & vbCrLf & "Company=見本不動産" & vbCrLf & "Address=東京都千代田区1-1" & vbCrLf &
                          "Tel=03-0000-0000" & vbCrLf & "Fax=03-0000-0001" & vbCrLf & "URL=http://www.example.jp/" & vbCrLf &
                          "PhURL=http://m.example.jp/" & vbCrLf & "Email=info@example.jp" & vbCrLf, ShiftJis)
        File.WriteAllText(Path.Combine(system, "B_SysDat.ini"), "[CustomFixedProperty]" & vbCrLf & "TodayStyle=2" & vbCrLf, ShiftJis)
        File.WriteAllText(Path.Combine(system, "B_SysHp.ini"), "[Homepage]" & vbCrLf & "NewUpDate=7" & vbCrLf, ShiftJis)
    End Sub

    ''' <summary>
    ''' An existing database is kept, as the host keeps its data.
    ''' </summary>
    Private Shared Sub CreateDatabase(ByVal file As String, ByVal schema As String)
        If System.IO.File.Exists(file) Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            conn.Open()
            Using cmd As Mono.Data.Sqlite.SqliteCommand = conn.CreateCommand()
                cmd.CommandText = System.IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", schema))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes stepmail_appmsg in Stepmail's FileChecker form: time, name, GUID, message.
    ''' </summary>
    Public Shared Sub PostNotice(ByVal folder As String, ByVal message As String)
        File.WriteAllLines(Path.Combine(folder, "stepmail_appmsg"),
                           {Date.Now.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), "host", Guid.NewGuid().ToString(), message}, ShiftJis)
    End Sub

End Class
