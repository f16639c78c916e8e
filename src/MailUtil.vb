' Checks and uses mail server connections. MailUtils opens a bare SMTP session to test an
' account's server and port, and sorts socket failures into logged causes, using an HTTP probe to
' tell a wrong server address from a missing internet link. SendMail holds one SMTP client per
' instance: Open configures it from a MailAccountItem and may log in to POP first, Send sends one
' prepared message and turns protocol and socket errors into readable messages, and Close shuts
' both clients down. Send relies on the client that Open creates, and Close clears both fields so
' that a later Open rebuilds them.
Imports System.Net
Imports System.Net.NetworkInformation
Imports Dart.PowerTCP.SecureMail
Imports System.Text.RegularExpressions
Imports System.IO
Imports RL3.Utilities

Public Class MailUtils

    ''' <summary>
    ''' Succeeds once the server's greeting and its reply to EHLO have both been received; no login
    ''' or mail is attempted, and the reply contents are not inspected.
    ''' </summary>
    Public Shared Function SmtpInfoCheck(ByRef info As MailAccountItem) As Boolean

        Dim smtp As New Smtp
        Try
            smtp.Connection.Connect(info.SmtpServer, info.SmtpPortNo)
            smtp.Connection.Receive()

            smtp.Connection.Send("EHLO " & info.SmtpServer & vbCrLf)
            smtp.Connection.Receive()

            Return True

        Catch sex As Net.Sockets.SocketException
            ' 10061 (connection refused) is logged as a wrong port. 11004 (name lookup returned no
            ' data) is narrowed further: no network interface up means no network, a network with
            ' a failing HTTP probe means no internet, and both working means a wrong server
            ' address.
            Select Case sex.ErrorCode
                Case 10061
                    Logger.WarnOut("[MailUtils.SmtpInfoCheck -> Exception] 送信ポート番号が不正です。", sex, Nothing, "", 0)
                Case 11004
                    If NetworkInterface.GetIsNetworkAvailable() Then
                        If IsInternetConnected() Then
                            Logger.WarnOut("[MailUtils.SmtpInfoCheck -> Exception] 送信サーバのアドレスが不正です。", sex, Nothing, "", 0)
                        Else
                            Logger.WarnOut("[MailUtils.SmtpInfoCheck -> Exception] 使用しているPCがインターネットに接続されていません。", sex, Nothing, "", 0)
                        End If
                    Else
                        Logger.WarnOut("[MailUtils.SmtpInfoCheck -> Exception] ネットワークが繋がっていません。", sex, Nothing, "", 0)
                    End If
                Case Else
                    Logger.WarnOut("[MailUtils.SmtpInfoCheck -> Exception]", sex, Nothing, "", 0)
                    MsgBox(sex.Message, MsgBoxStyle.Critical, "システムエラー")
            End Select
            ' Each socket case returns False after logging; only the unmatched codes also tell the
            ' user directly through a dialog.
            Return False

        Catch ex As Exception
            Logger.WarnOut("[MailUtils.SmtpInfoCheck -> Exception]", ex, Nothing, "", 0)
            Return False

        Finally
            ' Runs on success and on every failure, so the client is disposed whichever path is
            ' taken.
            smtp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sends a HEAD request to a fixed public site and treats any returned response as connected.
    ''' HttpWebRequest throws for error statuses as well as for network failures, so both count as
    ''' not connected.
    ''' </summary>
    Public Shared Function IsInternetConnected() As Boolean
        Dim url As String = "http://www.yahoo.com"
        Dim req As HttpWebRequest = Nothing
        Dim res As HttpWebResponse = Nothing
        Try
            req = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "HEAD"
            res = CType(req.GetResponse(), HttpWebResponse)
            Console.WriteLine(CInt(res.StatusCode))
            Return True
        Catch ex As Exception
            Logger.WarnOut("[MailUtils.IsInternetConnected -> Exception]", ex, Nothing, "", 0)
            Return False
        Finally
            If res IsNot Nothing Then res.Close()
        End Try
    End Function

End Class

Public Class SendMail
    Implements IDisposable
#Region " IDisposable Support "
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを実装できるよう Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Created by Open and PopLogin, set back to Nothing by Close; _pop is only created when the
    ''' account's SmtpAuth is 3.
    ''' </summary>
    Protected _smtp As Smtp = Nothing
    Protected _pop As Pop = Nothing

    Public Sub Open(ByRef item As MailAccountItem)
        Logger.DebugOut("[SendMail][Open]", Nothing, Nothing, "", 0)

        Try
            ' An existing client is reused if Open runs again without Close, and the handlers
            ' below are added on every call; Close removes one subscription of each, so one Close
            ' is expected per Open.
            If _smtp Is Nothing Then _smtp = New Smtp()
            AddHandler _smtp.Progress, AddressOf SmtpProgress
            AddHandler _smtp.Trace, AddressOf SmtpTrace

            With _smtp
                ' Reset on each Open, so only authentication modes 1 and 2 raise it to Auto.
                .Security = Security.None
                .HelloName = GetComputerName(My.Computer.Name)
                .MailFrom = item.MailFrom(True)
                .Server = item.SmtpServer
                .ServerPort = item.SmtpPortNo
                ' TimeOut is in seconds and the client takes milliseconds: 30 becomes 30000.
                .Timeout = item.TimeOut * 1000

                ' 0 means no login. 1 reuses the POP account and password. 2 uses separate SMTP
                ' credentials. 3 logs in to POP first and sends no SMTP credentials. Any other
                ' value leaves Username and Password unchanged. 1 and 2 send the credentials over TLS
                ' where the server offers it.
                Select Case item.SmtpAuth
                    Case 0, 3
                        .Username = String.Empty
                        .Password = String.Empty
                        If item.SmtpAuth = 3 Then PopLogin(item)
                    Case 1
                        .Username = item.Account
                        .Password = item.Password
                        .Security = Security.Auto
                    Case 2
                        .Username = item.SmtpAccount
                        .Password = item.SmtpPassword
                        .Security = Security.Auto
                End Select

            End With

        Catch ex As Exception
            Logger.WarnOut("[SendMail][Open->Catch]", ex, Nothing, "", 0)
            Throw ex

        End Try
    End Sub

    Public Sub Close()
        Logger.DebugOut("[SendMail][Close]", Nothing, Nothing, "", 0)

        Try
            If _smtp IsNot Nothing Then
                ' Handlers are removed whether or not a connection is still open, undoing the
                ' subscriptions made in Open.
                If _smtp.Connected Then _smtp.Close()
                RemoveHandler _smtp.Progress, AddressOf SmtpProgress
                RemoveHandler _smtp.Trace, AddressOf SmtpTrace
            End If
            If _pop IsNot Nothing Then
                ' A still-connected POP session is ended with Logout before its handlers are
                ' removed.
                If _pop.Connected Then _pop.Logout()
                RemoveHandler _pop.Progress, AddressOf PopProgress
                RemoveHandler _pop.Trace, AddressOf PopTrace
            End If

        Catch ex As Exception
            Logger.WarnOut("[SendMail][Close->Catch]", ex, Nothing, "", 0)
            Throw ex

        Finally
            ' Both fields are cleared even when closing throws, so the next Open starts fresh; a POP
            ' connection left open by the throw is released first.
            If _pop IsNot Nothing Then _pop.Dispose()
            _smtp = Nothing
            _pop = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Logs in to POP with the account's POP server, port, account and password before SMTP
    ''' sending. A failure is logged and rethrown, so Open fails with it as well.
    ''' </summary>
    Protected Sub PopLogin(ByRef item As MailAccountItem)
        Logger.DebugOut("[SendMail][PopLogin]", Nothing, Nothing, "", 0)

        Try
            If _pop Is Nothing Then _pop = New Pop()
            AddHandler _pop.Progress, AddressOf PopProgress
            AddHandler _pop.Trace, AddressOf PopTrace
            _pop.Login(item.PopServer, item.PopPortNo, String.Empty, 0, item.Account, item.Password, PopLoginMethod.Normal)

        Catch ex As Exception
            Logger.WarnOut("[SendMail][PopLogin->Catch]", ex, Nothing, "", 0)
            Throw ex

        End Try
    End Sub

    ''' <summary>
    ''' Only checks that item is not Nothing; what is sent comes entirely from msg, using the client
    ''' Open prepared. On success it logs the sent length and each recipient from the result.
    ''' Failures are never returned as False: protocol and socket errors are rethrown as a new
    ''' Exception carrying a user-facing message with the original as its inner exception, and
    ''' anything else is rethrown as is.
    ''' </summary>
    Public Function Send(ByRef item As SendItem, ByRef msg As MessageStream) As Boolean

        Logger.DebugOut("[SendMail][Send]", Nothing, Nothing, "", 0)

        ' A Nothing item returns False before any network activity.
        If item Is Nothing Then Return False

        Dim errmes As String = String.Empty

        Try
            Dim result As SmtpResult = _smtp.Send(msg)

            Logger.InfoOut("[SendMail][Send]result.SentLength:" & result.SentLength, Nothing, Nothing, "", 0)
            For Each addr As MailAddress In result.Recipients
                Logger.InfoOut("[SendMail][Send]result.Recipients:" & addr.Address, Nothing, Nothing, "", 0)
            Next

            Return True

        Catch protocolex As ProtocolException
            Dim errtext As String = protocolex.Message
            ' The order of the checks matters. An authentication failure wins first. Next, the
            ' first To recipient's local part, when there is one, is checked for characters not
            ' allowed unquoted, including the full-width space.
            If Regex.IsMatch(errtext, "authentication failed") Then
                errmes = "メールアカウント又はパスワードが間違っています。"
            ElseIf msg.To.Count > 0 AndAlso Regex.IsMatch(msg.To(0).User, "[:;()<>\[\]\@\\\, 　]") Then
                errmes = "宛先メールに禁則文字有り：" & msg.To(0).User & "@" & msg.To(0).Domain
            ElseIf Regex.IsMatch(errtext, "Need RCPT") Then
                errmes = "宛先アドレス及び送信サーバの設定を確認してください。"
            ElseIf Regex.IsMatch(errtext, "553 5\.1\.8") And Regex.IsMatch(errtext, "Domain of sender address|domain of sender address") Then
                errmes = "メールの設定にてメールアドレスが間違っている可能性があります。"
            Else
                ' With no known pattern, the server's text is passed on unchanged.
                errmes = protocolex.Message
            End If
            Logger.WarnOut("[SendMail][Send->Catch(protcol)]" & errmes, protocolex, Nothing, "", 0)
            Throw New Exception(errmes, protocolex)

        Catch sex As Net.Sockets.SocketException
            ' Same codes as SmtpInfoCheck but with no HTTP probe, so 11004 with a network up is
            ' always reported as a wrong server address.
            If sex.ErrorCode = 10061 Then
                errmes = sex.Message & "送信ポートが間違っている可能性があります。"
            ElseIf sex.ErrorCode = 11004 Then
                If NetworkInterface.GetIsNetworkAvailable() Then
                    errmes = "メールサーバのアドレスが間違っています。"
                Else
                    errmes = "ネットワークが繋がっていません。"
                End If
            Else
                errmes = sex.Message
            End If
            Logger.WarnOut("[SendMail][Send->Catch(socket)]" & errmes, sex, Nothing, "", 0)
            Throw New Exception(errmes, sex)

        Catch ex As Exception
            Logger.WarnOut("[SendMail][Send->Catch]", ex, Nothing, "", 0)
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Only writes when DebugMonitor is on, although the debug log line above is emitted on every
    ''' call. Each protocol segment is converted with the system default code page and appended to a
    ''' daily file in the startup folder, named smtptrace followed by the date as yyyy_MM_dd.
    ''' </summary>
    Protected Sub SmtpTrace(ByVal sender As System.Object, ByVal e As SegmentEventArgs)
        Logger.DebugOut("[SendMail][SmtpTrace]", Nothing, Nothing, "", 0)

        If SystemParameter.DebugMonitor = False Then Exit Sub
        Dim logPath As String = Utilities.AddBackslashEndsWith(Application.StartupPath, "\")
        Dim buffer() As Byte = System.Text.Encoding.Default.GetBytes(e.Segment.ToString())
        ' FileMode.Append creates the file when it is missing and starts writing at its end, so
        ' segments from the whole day build up in one file.
        Using ws As New FileStream(logPath & "smtptrace" & DateTime.Today.ToString("yyyy_MM_dd") & ".log", FileMode.Append)
            ws.Write(buffer, 0, buffer.Length)
            ws.Close()
        End Using
    End Sub

    Protected Sub SmtpProgress(ByVal sender As System.Object, ByVal e As ProgressEventArgs)
        Logger.DebugOut("[SendMail][SmtpProgress]", Nothing, Nothing, "", 0)
        Logger.DebugOut("[SendMail][SmtpProgress]e.Position:" & e.Position.ToString(), Nothing, Nothing, "", 0)
        Logger.DebugOut("[SendMail][SmtpProgress]e.Length:" & e.Length.ToString(), Nothing, Nothing, "", 0)
    End Sub

    ''' <summary>
    ''' Same as SmtpTrace for the POP session, writing to a daily file named poptrace followed by
    ''' the date.
    ''' </summary>
    Protected Sub PopTrace(ByVal sender As System.Object, ByVal e As SegmentEventArgs)
        Logger.DebugOut("[SendMail][PopTrace]", Nothing, Nothing, "", 0)

        If SystemParameter.DebugMonitor = False Then Exit Sub
        Dim logPath As String = Utilities.AddBackslashEndsWith(Application.StartupPath, "\")
        Dim buffer() As Byte = System.Text.Encoding.Default.GetBytes(e.Segment.ToString())
        Using ws As New FileStream(logPath & "poptrace" & DateTime.Today.ToString("yyyy_MM_dd") & ".log", FileMode.Append)
            ws.Write(buffer, 0, buffer.Length)
            ws.Close()
        End Using
    End Sub

    Protected Sub PopProgress(ByVal sender As System.Object, ByVal e As PopProgressEventArgs)
        Logger.DebugOut("[SendMail][PopProgress]", Nothing, Nothing, "", 0)
        Logger.DebugOut("[SendMail][PopProgress]e.Position:" & e.Position.ToString(), Nothing, Nothing, "", 0)
        Logger.DebugOut("[SendMail][PopProgress]e.Length:" & e.Length.ToString(), Nothing, Nothing, "", 0)
    End Sub

    ''' <summary>
    ''' Used as the HELO name. Any character outside 0x01-0x7E, such as a Japanese machine name,
    ''' replaces the whole name with "LocalHost", so only ASCII reaches the SMTP greeting.
    ''' </summary>
    Protected Function GetComputerName(ByRef name As String) As String
        Logger.DebugOut("[SendMail][GetComputerName]", Nothing, Nothing, "", 0)

        If Regex.IsMatch(name, "[^\x01-\x7E]") Then
            Return "LocalHost"
        Else
            Return name
        End If
    End Function

End Class
