' Stand-in for the Dart PowerTCP SecureMail component, built on MailKit/MimeKit:
' a plain text message, turned into a MimeKit message to send and to store.

''' <summary>Header fields the caller may add.</summary>
Public Enum HeaderLabelType
    ReplyTo
End Enum

''' <summary>Extra header fields, written after the usual ones.</summary>
Public Class MessageHeaders
    Friend ReadOnly Items As New List(Of KeyValuePair(Of HeaderLabelType, String))

    Public Sub Add(ByVal label As HeaderLabelType, ByVal value As String)
        Items.Add(New KeyValuePair(Of HeaderLabelType, String)(label, value))
    End Sub
End Class

''' <summary>
''' Subject, names and text go out in Charset (e.g. "ISO-2022-JP"). Message-Id and Date are fixed at the
''' first build, so the stored copy is the message that was sent.
''' </summary>
Public Class MessageStream
    Public Property [To] As New MailAddresses()
    Public Property CC As New MailAddresses()
    Public Property BCC As New MailAddresses()
    Public Property From As MailAddress
    Public Property Charset As String = "utf-8"
    Public ReadOnly Property Header As New MessageHeaders()
    Public Property Subject As String = String.Empty
    Public Property Text As String = String.Empty

    Private _messageId As String = Nothing
    Private _date As DateTimeOffset

    ''' <summary>Writes the whole message (headers and body, CRLF lines) to stream. Bcc is kept in this copy.</summary>
    Public Sub Store(ByVal stream As Stream)
        Dim options As FormatOptions = FormatOptions.Default.Clone()
        options.NewLineFormat = NewLineFormat.Dos
        ToMimeMessage().WriteTo(options, stream)
    End Sub

    ''' <summary>Nothing is held open.</summary>
    Public Sub Close()
    End Sub

    Friend ReadOnly Property TextEncoding As Encoding
        Get
            Return Encoding.GetEncoding(Charset)
        End Get
    End Property

    Friend Function ToMimeMessage() As MimeMessage
        Dim enc As Encoding = TextEncoding
        Dim m As New MimeMessage()
        If From IsNot Nothing Then m.From.Add(From.ToMailbox(enc))
        For Each a As MailAddress In [To]
            m.To.Add(a.ToMailbox(enc))
        Next
        For Each a As MailAddress In CC
            m.Cc.Add(a.ToMailbox(enc))
        Next
        For Each a As MailAddress In BCC
            m.Bcc.Add(a.ToMailbox(enc))
        Next
        For Each h As KeyValuePair(Of HeaderLabelType, String) In Header.Items
            Select Case h.Key
                Case HeaderLabelType.ReplyTo
                    m.ReplyTo.Add(New MailAddress(h.Value).ToMailbox(enc))
            End Select
        Next
        m.Headers.Replace(HeaderId.Subject, enc, Subject)

        Dim body As New TextPart("plain")
        body.SetText(enc, Text)
        m.Body = body

        If _messageId Is Nothing Then
            _messageId = MimeKit.Utils.MimeUtils.GenerateMessageId()
            _date = DateTimeOffset.Now
        End If
        m.MessageId = _messageId
        m.Date = _date
        ' Picks the Content-Transfer-Encoding (7bit for ISO-2022-JP text).
        m.Prepare(EncodingConstraint.SevenBit)
        Return m
    End Function
End Class
