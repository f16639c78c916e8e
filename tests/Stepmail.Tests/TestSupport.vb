Imports System.Text
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' MainForm with its protected parts opened to the tests; the data folder is given instead of
''' Application.StartupPath.
''' </summary>
Public Class TestMainForm
    Inherits MainForm

    Public Sub New(ByVal applicationPath As String)
        _applicationPath = applicationPath
    End Sub

    Public Function ReadLog(Optional ByVal allData As Boolean = False) As DataTable
        Return SendLogRead(allData)
    End Function

    Public Function DeleteLog() As Boolean
        Return SendLogDelete()
    End Function

    Public Function ReadNotice() As String
        Return CheckApplicationMessage()
    End Function

    Public Sub ShowLog(ByVal dt As DataTable)
        logDataGridViewRefresh(dt)
    End Sub

    Public Sub Monitor(ByVal message As String)
        mainWorkerMonitor(message, True)
    End Sub

    Public Sub Log(ByVal lv As RL3.Utilities.Logger.LEVEL, ByVal message As String)
        LogOutput(lv, message)
    End Sub

    Public ReadOnly Property MonitorWindow As MonitorForm
        Get
            Return _monitorForm
        End Get
    End Property

End Class

Public Module TestData

    ''' <summary>
    ''' A new data folder laid out by the host stand-in, ending with a separator as the program's
    ''' application path does.
    ''' </summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "stepmail-" & Guid.NewGuid().ToString("N")) & "/"
        HostFolder.Layout(folder)
        Return folder
    End Function

    Public Function Dream(ByVal folder As String) As String
        Return folder & "B_db/B6ProDB.mdb"
    End Function

    Public Function Mail(ByVal folder As String) As String
        Return folder & "B_db/B6ProMailDB.mdb"
    End Function

    Public Function ConnectionString(ByVal database As String) As String
        Dim builder As New RL3.Utilities.OleDbConnectionStringBuildHelper With {.Database = database}
        builder.Build()
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' The README's example data: mail account 1 (pointed at the given SMTP port), scenario 1 with two
    ''' steps, and two customers whose first step is due.
    ''' </summary>
    Public Sub AddExample(ByVal folder As String, ByVal smtpPort As Integer)
        Execute(Mail(folder), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example-account.sql")))
        Execute(Mail(folder), "UPDATE メールアカウントマスタ SET SMTPポート番号=?", smtpPort)
        Execute(Dream(folder), File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example-step.sql")))
    End Sub

    Public Function Stamp(ByVal value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function Execute(ByVal database As String, ByVal sql As String, ParamArray values As Object()) As Object
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & database)
            conn.Open()
            Using cmd As Mono.Data.Sqlite.SqliteCommand = conn.CreateCommand()
                cmd.CommandText = sql
                For Each value As Object In values
                    cmd.Parameters.Add(New Mono.Data.Sqlite.SqliteParameter With {.Value = value})
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Module
