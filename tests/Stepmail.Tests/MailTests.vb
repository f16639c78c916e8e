Imports System.Net
Imports System.Net.Sockets
Imports Dart.PowerTCP.SecureMail

Public Class MailTests

    ''' <summary>
    ''' The POP account (pop-user) and the SMTP account (smtp-user) differ, so the server's login
    ''' record shows which of them an auth mode used.
    ''' </summary>
    Private Shared Function Account(ByVal port As Integer, ByVal auth As Integer) As MailAccountItem
        Return New MailAccountItem With {.SenderName = "ステップ配信係", .Email = "step@example.jp", .SmtpServer = "127.0.0.1", .SmtpPortNo = port,
                                        .SmtpAuth = auth, .Account = "pop-user", .Password = "pass", .SmtpAccount = "smtp-user", .SmtpPassword = "pass", .TimeOut = 10}
    End Function

    <Fact>
    Public Sub SmtpLoginUsesTheAccountOfItsAuthModeAndARefusalIsToldToTheUser()
        Dim item As New SendItem
        Dim msg As New MessageStream With {.From = New MailAddress("step@example.jp"), .To = New MailAddresses("taro@example.jp", ";"), .Subject = "s", .Text = "t"}
        Using server As New SmtpTestServer With {.User = "smtp-user", .Password = "pass", .RefusedRecipient = "nobody@example.jp"}
            Using sender As New SendMail
                ' Auth mode 2 logs in with SmtpAccount, which the server accepts, so Send returns
                ' True.
                sender.Open(Account(server.Port, 2))
                Assert.True(sender.Send(item, msg))
                sender.Close()

                ' Auth mode 1 logs in with the other account, which the server refuses. Send then
                ' throws with the fixed message about a wrong account or password.
                sender.Open(Account(server.Port, 1))
                Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Function() sender.Send(item, msg))
                Assert.Equal("メールアカウント又はパスワードが間違っています。", refused.Message)
                sender.Close()

                ' A refused recipient of a message without To is told as the server said it.
                Dim bccOnly As New MessageStream With {.From = msg.From, .BCC = New MailAddresses("nobody@example.jp", ";"), .Subject = "s", .Text = "t"}
                ' Mode 2 logs in here, so this failure comes from the recipient: the message
                ' starts with the server's 550 reply instead of the fixed text.
                sender.Open(Account(server.Port, 2))
                refused = Assert.ThrowsAny(Of Exception)(Function() sender.Send(item, bccOnly))
                Assert.StartsWith("550", refused.Message)
                sender.Close()
            End Using
            ' Only the first send was delivered, and it logged in as smtp-user. The refused login
            ' and the refused recipient stored nothing.
            Assert.Equal({"smtp-user"}, server.Messages.Select(Function(m) m.Login))
        End Using

        ' Credentials go only over TLS when the server offers STARTTLS.
        Using server As New SmtpTestServer With {.User = "smtp-user", .Password = "pass", .OfferStartTls = True}
            Using sender As New SendMail
                sender.Open(Account(server.Port, 2))
                ' Send throws here. The server records that STARTTLS was asked and holds no
                ' message.
                Assert.ThrowsAny(Of Exception)(Function() sender.Send(item, msg))
                sender.Close()
            End Using
            Assert.True(server.StartTlsAsked)
            Assert.Empty(server.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SmtpInfoCheckSaysWhetherTheServerAnswers()
        Using server As New SmtpTestServer
            ' A listening test server makes SmtpInfoCheck return True.
            Assert.True(MailUtils.SmtpInfoCheck(Account(server.Port, 0)))
        End Using
        ' Port 0 lets the system pick a free port. Once the listener stops, nothing listens there,
        ' so the check must give False.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        Assert.False(MailUtils.SmtpInfoCheck(Account(port, 0)))
    End Sub

End Class
