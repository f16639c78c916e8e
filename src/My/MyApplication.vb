' Handles application-level events. Startup requires a first command-line switch of -sa or -ms and
' stores it in SharedParameter, along with either the machine name or the user name as UniqueName.
' It then points Logger at a daily log file beside the executable and sets its level and
' error-mail settings. Because Logger is configured only at Startup, the later handlers that log
' unhandled exceptions and network changes depend on Startup having run first.
Imports System.Reflection
Imports System.IO
Imports RL3.Windows.Forms
Imports System.Security.Permissions
Imports RL3.Utilities

Namespace My
''' <summary>
''' マイアプリケーション
''' </summary>
''' <remarks></remarks>
Partial Class MyApplication

#Region "イベント定義"
    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        ' Environment.Exit ends the process at once with exit code 0, even though this is an error
        ' path.
        If My.Application.CommandLineArgs.Count < 1 Then
            MessageBox.Show("引数が足りません。", SharedParameter.ApplicatonName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(0)
        End If
        ' Only the first argument is read; any further arguments are ignored.
        Dim cmdArg As String = My.Application.CommandLineArgs.Item(0)
        'コマンドラインのチェック

        SharedParameter.CommandArg = cmdArg
        ' The comparison ignores case, so "-SA" and "-Ms" are accepted.
        If String.Compare(cmdArg, "-sa", True) = 0 Then
            SharedParameter.UniqueName = System.Environment.MachineName  '詳細エラーメール用の名前マシン名
        ElseIf String.Compare(cmdArg, "-ms", True) = 0 Then
            SharedParameter.UniqueName = System.Environment.UserName '詳細エラーメール用のユーザー名
        Else
            MessageBox.Show("引数が異常です。", SharedParameter.ApplicatonName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(0)
        End If
        ' The log is written next to the running assembly, wherever the executable is launched
        ' from.
        Dim execPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location '　デバッグ実行はbin\Debugから
        Dim execDirectory As String = System.IO.Path.GetDirectoryName(execPath)
        ' The name is the assembly name plus the day in yyyy_MM_dd form plus ".log". The date is
        ' fixed at startup, so a run that spans midnight keeps writing to the first day's file.
        Logger.LogFilePath = execDirectory + "\" + My.Application.Info.AssemblyName + "_" + Date.Today.ToString("yyyy_MM_dd") + ".log"
        Logger.LogOutLevel = Logger.LEVEL.INFO
        'エラーメール送信
        Logger.ErrorMailSend = False    'エラーメールを送る(True/False)
        Logger.ErrorMailsmtpHostName = "mailhost.example"    'エラーメールSMTPサーバー
        Logger.ErrorMailtoAddressList = New List(Of String) From {"app-error@mailhost.example"} 'エラーメールあて先
        Logger.ErrorMailfromAddress = "app-error@mailhost.example"      'エラーメール送信元
    End Sub
    Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance

    End Sub

    Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

    End Sub

    Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        Dim logMessage As String = "ハンドルされていない例外がアプリケーションで発生しました。"
        ' Logs the message and the exception through Logger.ErrorOut.
        Logger.ErrorOut(logMessage, e.Exception, Nothing, "", 0)
    End Sub

    Private Sub MyApplication_NetworkAvailabilityChanged(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
        Dim logPrefix As String = "[" + My.Application.Info.AssemblyName + " " + My.Application.Info.Version.ToString + "]" + "[" + Environment.UserName + "]"
        Logger.InfoOut(logPrefix + " IsNetworkAvailable -> " + e.IsNetworkAvailable.ToString, Nothing, Nothing, "", 0)
    End Sub

#End Region

End Class

End Namespace
