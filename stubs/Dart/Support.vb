' Stand-in for the Dart PowerTCP SecureMail component, built on MailKit/MimeKit:
' event data, the exception for a refused command, and the adapters that take MailKit's trace and progress.

''' <summary>A piece of protocol text sent or received; ToString gives the text.</summary>
Public Class Segment
    Private ReadOnly _text As String

    Public Sub New(ByVal text As String)
        _text = text
    End Sub

    Public Overrides Function ToString() As String
        Return _text
    End Function
End Class

Public Class SegmentEventArgs : Inherits EventArgs
    Public ReadOnly Property Segment As Segment

    Public Sub New(ByVal segment As Segment)
        Me.Segment = segment
    End Sub
End Class

''' <summary>Bytes transferred so far; Length is 0 when the total is not known.</summary>
Public Class ProgressEventArgs : Inherits EventArgs
    Public ReadOnly Property Position As Long
    Public ReadOnly Property Length As Long

    Public Sub New(ByVal position As Long, ByVal length As Long)
        Me.Position = position
        Me.Length = length
    End Sub
End Class

Public Class PopProgressEventArgs : Inherits ProgressEventArgs
    Public Sub New(ByVal position As Long, ByVal length As Long)
        MyBase.New(position, length)
    End Sub
End Class

''' <summary>The server refused a command; Message holds its reply, e.g. "535 5.7.8 authentication failed".</summary>
Public Class ProtocolException : Inherits Exception
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class

Friend Module MailKitErrors
    ''' <summary>
    ''' A refused command becomes ProtocolException, a wrapped socket error is unwrapped, anything else is
    ''' returned as it is.
    ''' </summary>
    Friend Function Map(ByVal ex As Exception, ByVal lastReply As String) As Exception
        If TypeOf ex.InnerException Is SocketException Then Return ex.InnerException
        If TypeOf ex Is AuthenticationException Then
            ' The server's reply; MailKit's words are added when the exception does not keep the reply.
            Dim text As String = If(ex.InnerException IsNot Nothing, ReplyText(ex.InnerException), lastReply.Trim() & " " & ex.Message)
            If Not text.Contains("authentication failed") Then text &= " (authentication failed)"
            Return New ProtocolException(text, ex)
        End If
        If TypeOf ex Is CommandException OrElse TypeOf ex Is MailKit.ProtocolException Then
            Return New ProtocolException(ReplyText(ex), ex)
        End If
        Return ex
    End Function

    Private Function ReplyText(ByVal ex As Exception) As String
        If TypeOf ex Is SmtpCommandException Then
            Return CInt(DirectCast(ex, SmtpCommandException).StatusCode).ToString() & " " & ex.Message
        End If
        If TypeOf ex Is Pop3CommandException Then
            Return "-ERR " & DirectCast(ex, Pop3CommandException).StatusText & " " & ex.Message
        End If
        Return ex.Message
    End Function
End Module

''' <summary>Hands each piece of protocol text MailKit logs to report.</summary>
Friend Class TraceLogger : Implements IProtocolLogger
    Private ReadOnly _report As Action(Of String)
    ''' <summary>The last text the server sent.</summary>
    Public LastServerText As String = String.Empty

    Public Sub New(ByVal report As Action(Of String))
        _report = report
    End Sub

    Public Property AuthenticationSecretDetector As IAuthenticationSecretDetector Implements IProtocolLogger.AuthenticationSecretDetector

    Public Sub LogConnect(ByVal uri As Uri) Implements IProtocolLogger.LogConnect
        _report("Connected to " & uri.ToString() & vbCrLf)
    End Sub

    Public Sub LogClient(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements IProtocolLogger.LogClient
        _report(Encoding.GetEncoding(28591).GetString(buffer, offset, count))
    End Sub

    Public Sub LogServer(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements IProtocolLogger.LogServer
        LastServerText = Encoding.GetEncoding(28591).GetString(buffer, offset, count)
        _report(LastServerText)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>Hands MailKit's progress reports to report and keeps the last position.</summary>
Friend Class TransferProgress : Implements ITransferProgress
    Private ReadOnly _report As Action(Of Long, Long)
    Public Position As Long

    Public Sub New(ByVal report As Action(Of Long, Long))
        _report = report
    End Sub

    Public Sub Report(ByVal bytesTransferred As Long) Implements ITransferProgress.Report
        Report(bytesTransferred, 0)
    End Sub

    Public Sub Report(ByVal bytesTransferred As Long, ByVal totalSize As Long) Implements ITransferProgress.Report
        Position = bytesTransferred
        _report(bytesTransferred, totalSize)
    End Sub
End Class
