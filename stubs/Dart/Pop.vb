' Stand-in for the Dart PowerTCP SecureMail component, built on MailKit/MimeKit:
' a POP3 login (MailKit's Pop3Client), used for POP before SMTP.

Public Enum PopLoginMethod
    ''' <summary>USER and PASS.</summary>
    Normal
End Enum

Public Class Pop : Inherits System.ComponentModel.Component
    Public Event Trace(ByVal sender As Object, ByVal e As SegmentEventArgs)
    ''' <summary>Raised while mail is read; a login reads none.</summary>
    Public Event Progress(ByVal sender As Object, ByVal e As PopProgressEventArgs)

    Private _client As Pop3Client = Nothing
    Private ReadOnly _trace As New TraceLogger(Sub(text) RaiseEvent Trace(Me, New SegmentEventArgs(New Segment(text))))

    Public ReadOnly Property Connected As Boolean
        Get
            Return _client IsNot Nothing AndAlso _client.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' Connects (no TLS) and logs in. localHost and localPort would bind the local end; the callers pass
    ''' String.Empty and 0 (any), so they are not used. A refused login throws ProtocolException.
    ''' </summary>
    Public Sub Login(ByVal server As String, ByVal port As Integer, ByVal localHost As String, ByVal localPort As Integer,
                     ByVal account As String, ByVal password As String, ByVal method As PopLoginMethod)
        Try
            _client = New Pop3Client(_trace)
            _client.Connect(server, port, SecureSocketOptions.None)
            ' Normal: USER and PASS only, neither APOP nor SASL.
            _client.AuthenticationMechanisms.Clear()
            _client.Capabilities = _client.Capabilities And Not Pop3Capabilities.Apop
            _client.Authenticate(account, password)
        Catch ex As Exception
            Dim mapped As Exception = MailKitErrors.Map(ex, _trace.LastServerText)
            If mapped Is ex Then Throw
            Throw mapped
        End Try
    End Sub

    ''' <summary>Says QUIT and closes.</summary>
    Public Sub Logout()
        If _client Is Nothing Then Return
        If _client.IsConnected Then _client.Disconnect(True)
        _client.Dispose()
        _client = Nothing
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _client IsNot Nothing Then
            _client.Dispose()
            _client = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
