' Holds the application's shared constants and its tunable settings. SharedParameter gives fixed
' file names and relative folders, some with %num% or %date% placeholders that callers replace
' before use. SystemParameter holds values that Read loads from an INI file in the system folder.
' Until Read runs, those values keep their declared initializers, and DebugMonitor gates the mail
' trace files.
Imports System.Globalization
Imports RL3.Utilities

Public Class SharedParameter
    Public Shared ReadOnly ApplicatonName As String = "＠dream-Progre売買版V6 - ステップメール"
    Public Shared CommandArg As String = String.Empty

    ''' <summary>
    ''' Writable and taken from the machine name; dreamLog copies it into its UserName when that
    ''' class is first used.
    ''' </summary>
    Public Shared UniqueName As String = My.Computer.Name

    ''' <summary>
    ''' Each relative folder ends with a backslash so that a file name can be appended directly
    ''' after it is joined to the startup path or ApplicationPath.
    ''' </summary>
    Public Shared ReadOnly DatabasePath As String = "B_db\"
    Public Shared ReadOnly LogPath As String = "B_log\"
    Public Shared ReadOnly SystemPath As String = "B_system\"
    ''' <summary>
    ''' %num% must be replaced before use, as in SystemConfig and SystemData below.
    ''' </summary>
    Public Shared ReadOnly SendedmailPath As String = "B_mail%num%\" & "送信済フォルダ\"

    Public Shared ReadOnly DreamDatabase As String = "B6ProDB.mdb"
    Public Shared ReadOnly MailDatabase As String = "B6ProMailDB.mdb"
    Public Shared ReadOnly DatabasePassword As String = "<database-password>"
    ''' <summary>
    ''' dreamLog replaces %date% with the current year and month as yyyyMM.
    ''' </summary>
    Public Shared ReadOnly DreamLogDatabase As String = "B_2000-%date%.log"
    Public Shared ReadOnly DreamLogPassword As String = "<log-database-password>"
    Public Shared ReadOnly StepmailLogDatabase As String = "StepmailLogDB.mdb"
    Public Shared ReadOnly StepmailLogPassword As String = "<stepmail-log-password>"

    Public Shared ReadOnly SystemConfig As String = "B_SysCfg%num%.ini"
    Public Shared ReadOnly SystemData As String = "B_SysDat%num%.ini"
    Public Shared ReadOnly SystemHomepage As String = "B_SysHp.ini"
    Public Shared ReadOnly SystemStep As String = "B_SysStep.ini"

    Public Shared ReadOnly TestTitle As String = "【シナリオ送信テスト】"
    Public Shared ReadOnly TestMessage As String = "__________このメッセージは＠dreamからのシナリオ送信テストにて送信されました。__________"

    ''' <summary>
    ''' Parsed with the invariant culture so the bounds do not depend on the machine's date format.
    ''' </summary>
    Public Shared ReadOnly MostMinDate As DateTime = Date.Parse("2000/01/01 00:00:00", DateTimeFormatInfo.InvariantInfo)
    Public Shared ReadOnly MostMaxDate As DateTime = Date.Parse("2999/12/31 23:59:59", DateTimeFormatInfo.InvariantInfo)

End Class

Public Class SystemParameter

    Public Shared Property DebugMonitor As Boolean = False
    Public Shared Property ScheduleInterval As Integer = 60
    Public Shared Property SendInterval As Integer = 10
    Public Shared Property AutoReturn As Integer = 76
    Public Shared Property BccAddress As String = String.Empty

    ''' <summary>
    ''' Loads the Property section of B_SysStep.ini in the B_system folder under the startup path.
    ''' BccAddress is trimmed. Any error is logged and rethrown, and the Using block disposes the
    ''' profile in either case.
    ''' </summary>
    Public Shared Sub Read()
        Logger.DebugOut("[SystemParameter][Read]", Nothing, Nothing, "", 0)

        Using sysProfile As New IniProfile
            Try
                With sysProfile
                    .FileName = Utilities.AddBackslashEndsWith(Application.StartupPath, "\") & SharedParameter.SystemPath & SharedParameter.SystemStep
                    .ApplicationName = "Property"

                    .KeyName = "ScheduleInterval"
                    SystemParameter.ScheduleInterval = .GetInteger(60)

                    .KeyName = "SendInterval"
                    SystemParameter.SendInterval = .GetInteger(1)

                    .KeyName = "AutoReturn"
                    SystemParameter.AutoReturn = .GetInteger(75)

                    .KeyName = "BccAddress"
                    SystemParameter.BccAddress = .GetString(String.Empty).Trim()

                    .KeyName = "DebugMonitor"
                    SystemParameter.DebugMonitor = .GetBoolean(False)

                    ' Only raises the logger to DEBUG; a False value leaves the current logging
                    ' level unchanged.
                    If SystemParameter.DebugMonitor = True Then
                        Logger.LogOutLevel = Logger.LEVEL.DEBUG
                    End If

                End With
            Catch ex As Exception
                Logger.WarnOut("[SystemParameter][Read->Catch]", ex, Nothing, "", 0)
                Throw ex

            Finally

            End Try
        End Using
    End Sub

End Class
