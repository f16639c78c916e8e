' Stand-in for the Dart PowerTCP SecureMail component, built on MailKit/MimeKit:
' the SMTP client (MailKit's SmtpClient) and a raw TCP connection for probing a server.

Public Enum Security
    ''' <summary>Plain connection, no TLS.</summary>
    None
    ''' <summary>TLS from the start on port 465; elsewhere STARTTLS when the server offers it.</summary>
    Auto
End Enum

Public Class SmtpResult
    Public Property SentLength As Long
    Public ReadOnly Property Recipients As New List(Of MailAddress)
End Class

''' <summary>
''' Send connects (and logs in when Username is set) if not yet connected; Close says QUIT.
''' A refused command throws ProtocolException; a failed connect throws SocketException.
''' </summary>
Public Class Smtp : Inherits System.ComponentModel.Component
    Public Event Trace(ByVal sender As Object, ByVal e As SegmentEventArgs)
    Public Event Progress(ByVal sender As Object, ByVal e As ProgressEventArgs)

    Public Property Server As String = String.Empty
    Public Property ServerPort As Integer = 25
    ''' <summary>The name given with EHLO.</summary>
    Public Property HelloName As String = String.Empty
    ''' <summary>Envelope sender (MAIL FROM); the message's From when Nothing.</summary>
    Public Property MailFrom As MailAddress
    Public Property Username As String = String.Empty
    Public Property Password As String = String.Empty
    ''' <summary>Milliseconds.</summary>
    Public Property Timeout As Integer = 120000
    Public Property Security As Security = Security.None

    Private _client As SmtpClient = Nothing
    Private ReadOnly _trace As New TraceLogger(Sub(text) RaiseEvent Trace(Me, New SegmentEventArgs(New Segment(text))))
    Private _connection As TcpConnection = Nothing

    ''' <summary>A raw connection beside the client, for sending and reading protocol text by hand.</summary>
    Public ReadOnly Property Connection As TcpConnection
        Get
            If _connection Is Nothing Then _connection = New TcpConnection()
            _connection.Timeout = Timeout
            Return _connection
        End Get
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Return _client IsNot Nothing AndAlso _client.IsConnected
        End Get
    End Property

    Public Function Send(ByVal message As MessageStream) As SmtpResult
        Dim result As New SmtpResult()
        Try
            If Not Connected Then
                _client = New SmtpClient(_trace)
                _client.Timeout = Timeout
                If HelloName <> String.Empty Then _client.LocalDomain = HelloName
                _client.Connect(Server, ServerPort, If(Security = Security.Auto, SecureSocketOptions.Auto, SecureSocketOptions.None))
                If Username <> String.Empty Then _client.Authenticate(Username, Password)
            End If

            Dim recipients As New List(Of MailboxAddress)
            For Each a As MailAddress In message.To.Concat(message.CC).Concat(message.BCC)
                recipients.Add(a.ToMailbox(message.TextEncoding))
                result.Recipients.Add(a)
            Next
            Dim sender As MailAddress = If(MailFrom, message.From)
            Dim progress As New TransferProgress(Sub(position, length) RaiseEvent Progress(Me, New ProgressEventArgs(position, length)))
            _client.Send(message.ToMimeMessage(), New MailboxAddress(String.Empty, sender.Address), recipients, Threading.CancellationToken.None, progress)
            result.SentLength = progress.Position
        Catch ex As Exception
            Dim mapped As Exception = MailKitErrors.Map(ex, _trace.LastServerText)
            If mapped Is ex Then Throw
            Throw mapped
        End Try
        Return result
    End Function

    Public Sub Close()
        If _client IsNot Nothing Then
            If _client.IsConnected Then _client.Disconnect(True)
            _client.Dispose()
            _client = Nothing
        End If
        If _connection IsNot Nothing Then _connection.Close()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If _client IsNot Nothing Then _client.Dispose()
            _client = Nothing
            If _connection IsNot Nothing Then _connection.Close()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>A plain TCP connection carrying ASCII protocol text.</summary>
Public Class TcpConnection
    Public Property Timeout As Integer = 120000

    Private _tcp As TcpClient = Nothing
    Private _stream As NetworkStream = Nothing

    Public Sub Connect(ByVal server As String, ByVal port As Integer)
        Close()
        _tcp = New TcpClient()
        _tcp.Connect(server, port)
        _stream = _tcp.GetStream()
        _stream.ReadTimeout = Timeout
    End Sub

    ''' <summary>Reads one whole reply (all its lines, up to a line "250 ..." without "-") and returns it.</summary>
    Public Function Receive() As String
        Dim buffer(4095) As Byte
        Dim text As New StringBuilder()
        Do
            Dim n As Integer = _stream.Read(buffer, 0, buffer.Length)
            If n = 0 Then Exit Do
            text.Append(Encoding.ASCII.GetString(buffer, 0, n))
        Loop Until IsWholeReply(text.ToString())
        Return text.ToString()
    End Function

    Public Sub Send(ByVal text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        _stream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Close()
        If _tcp IsNot Nothing Then _tcp.Close()
        _tcp = Nothing
        _stream = Nothing
    End Sub

    Private Shared Function IsWholeReply(ByVal text As String) As Boolean
        If Not text.EndsWith(vbLf) Then Return False
        Dim lines() As String = text.TrimEnd().Split(CChar(vbLf))
        Dim last As String = lines(lines.Length - 1).Trim()
        Return last.Length < 4 OrElse last(3) <> "-"c
    End Function
End Class
