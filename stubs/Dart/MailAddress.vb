' Stand-in for the Dart PowerTCP SecureMail component, built on MailKit/MimeKit:
' a mail address (display name, user, domain) and a list of addresses.

''' <summary>
''' One address. "user@domain" or "Name &lt;user@domain&gt;" is split at the last "@".
''' </summary>
Public Class MailAddress
    Public Property Friendly As String = String.Empty
    Public Property User As String = String.Empty
    Public Property Domain As String = String.Empty

    Public Sub New(ByVal address As String)
        Dim text As String = If(address, String.Empty).Trim()
        Dim lt As Integer = text.IndexOf("<"c)
        If lt >= 0 AndAlso text.EndsWith(">") Then
            Friendly = text.Substring(0, lt).Trim().Trim(""""c)
            text = text.Substring(lt + 1, text.Length - lt - 2).Trim()
        End If
        Dim at As Integer = text.LastIndexOf("@"c)
        If at >= 0 Then
            User = text.Substring(0, at)
            Domain = text.Substring(at + 1)
        Else
            User = text
        End If
    End Sub

    Public Sub New(ByVal friendly As String, ByVal user As String, ByVal domain As String)
        Me.Friendly = If(friendly, String.Empty)
        Me.User = If(user, String.Empty)
        Me.Domain = If(domain, String.Empty)
    End Sub

    ''' <summary>user@domain, without the display name.</summary>
    Public ReadOnly Property Address As String
        Get
            If Domain = String.Empty Then Return User
            Return User & "@" & Domain
        End Get
    End Property

    ''' <summary>MimeKit's form; the display name is encoded in the given charset.</summary>
    Friend Function ToMailbox(ByVal charset As Encoding) As MailboxAddress
        Return New MailboxAddress(charset, Friendly, Address)
    End Function
End Class

''' <summary>
''' Addresses from a text holding several, e.g. "a@x.jp;b@y.jp" with separator ";". Empty parts are skipped.
''' </summary>
Public Class MailAddresses : Inherits List(Of MailAddress)

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String, ByVal separator As String)
        For Each part As String In If(text, String.Empty).Split(New String() {separator}, StringSplitOptions.None)
            If part.Trim() <> String.Empty Then Add(New MailAddress(part))
        Next
    End Sub
End Class
