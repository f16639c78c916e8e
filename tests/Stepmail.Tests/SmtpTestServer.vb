Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A small SMTP server on 127.0.0.1 for the tests: EHLO, AUTH PLAIN (only User/Password pass),
''' MAIL, RCPT (RefusedRecipient is refused), DATA, RSET, NOOP, QUIT, and STARTTLS when offered (it
''' notes the request and hangs up). Each accepted message is kept with its envelope and login.
''' </summary>
Public Class SmtpTestServer
    Implements IDisposable

    ''' <summary>
    ''' One message as the server received it: the envelope sender, the accepted recipients, the
    ''' login in force, and the text after dot-unstuffing.
    ''' </summary>
    Public Class Received
        Public Property From As String
        Public Property Recipients As New List(Of String)
        Public Property Login As String
        Public Property Data As String
    End Class

    ''' <summary>
    ''' Port 0 lets the system pick a free port on loopback. Port reads it back once the listener
    ''' has started.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Connection threads add to this list under SyncLock on the list itself.
    ''' </summary>
    Public ReadOnly Messages As New List(Of Received)
    Public Property User As String = String.Empty
    Public Property Password As String = String.Empty
    Public Property RefusedRecipient As String = String.Empty
    Public Property OfferStartTls As Boolean
    Public Property StartTlsAsked As Boolean

    Public Sub New()
        ' Listening starts before the accept thread does, so Port is valid and connections queue
        ' as soon as the constructor returns.
        _listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Loops until Dispose stops the listener. AcceptTcpClient then throws SocketException or
    ''' ObjectDisposedException, which ends the thread quietly.
    ''' </summary>
    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = _listener.AcceptTcpClient()
                ' Each connection gets its own background thread, so neither accepting nor serving
                ' keeps the process alive.
                Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            ' SMTP replies must end in CRLF, and AutoFlush sends each reply at once so the client
            ' is never left waiting.
            Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim current As New Received
            writer.WriteLine("220 localhost test server")
            Try
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO", "HELO"
                            ' The multi-line EHLO reply goes out in one write. Only the last line
                            ' uses "250 " with a space, which marks the end of the reply.
                            writer.WriteLine("250-localhost" & vbCrLf & If(OfferStartTls, "250-STARTTLS" & vbCrLf, "") & "250 AUTH PLAIN")
                        Case "STARTTLS"
                            StartTlsAsked = True
                            writer.WriteLine("220 Ready to start TLS")
                            ' The connection is closed at once and no TLS handshake is made;
                            ' StartTlsAsked records that the client asked.
                            Exit Do
                        Case "AUTH"
                            Dim parts As String() = line.Split(" "c)
                            Dim response As String
                            ' AUTH PLAIN may carry its credentials on the same line; otherwise an
                            ' empty 334 prompt asks for them on the next line.
                            If parts.Length > 2 Then
                                response = parts(2)
                            Else
                                writer.WriteLine("334 ")
                                response = reader.ReadLine()
                            End If
                            ' The decoded text is authzid NUL user NUL password. For example,
                            ' "\0User\0Pwd" splits into {"", "User", "Pwd"}, so field 1 is the
                            ' user and field 2 is the password.
                            Dim fields As String() = Encoding.UTF8.GetString(Convert.FromBase64String(response)).Split(ChrW(0))
                            If fields(1) = User AndAlso fields(2) = Password Then
                                current.Login = fields(1)
                                writer.WriteLine("235 2.7.0 Authentication successful")
                            Else
                                writer.WriteLine("535 5.7.8 Error: authentication failed")
                            End If
                        Case "MAIL"
                            ' Everything after the first colon is kept, angle brackets included.
                            ' For example, "MAIL FROM:<a@b>" gives "<a@b>".
                            current.From = line.Substring(line.IndexOf(":"c) + 1).Trim()
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            ' The refusal is a substring match against the whole RCPT line.
                            If RefusedRecipient <> String.Empty AndAlso line.Contains(RefusedRecipient) Then
                                writer.WriteLine("550 5.1.1 No such user")
                            Else
                                current.Recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim())
                                writer.WriteLine("250 OK")
                            End If
                        Case "DATA"
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim data As New StringBuilder
                            Do
                                Dim dataLine As String = reader.ReadLine()
                                If dataLine = "." Then Exit Do
                                ' A leading dot doubled by the client is reduced back to one
                                ' (dot-unstuffing). Lines are rejoined with AppendLine, so they
                                ' end in Environment.NewLine.
                                data.AppendLine(If(dataLine.StartsWith(".."), dataLine.Substring(1), dataLine))
                            Loop
                            current.Data = data.ToString()
                            SyncLock Messages
                                Messages.Add(current)
                            End SyncLock
                            ' The next message on the same connection starts with an empty
                            ' envelope but keeps the login.
                            current = New Received With {.Login = current.Login}
                            writer.WriteLine("250 OK queued")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            ' RSET, NOOP and any other verb get a plain 250; RSET does not clear
                            ' the current envelope.
                            writer.WriteLine("250 OK")
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener ends the accept loop. Connections already open carry on in their
        ' own threads.
        _listener.Stop()
    End Sub

End Class
