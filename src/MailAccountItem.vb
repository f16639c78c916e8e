''' <summary>
''' Holds mail account settings (sender, POP and SMTP servers, ports, credentials and retention
''' options) as MailAccountItem entries. The collection stamps each item added through its own Add
''' or AddRange with a rising Identity from _index. It then finds or removes items by that Identity
''' and finds them by the account and division number pair. Items added through a base List
''' reference skip the stamping. Every string setter on MailAccountItem trims its value, so stored
''' text carries no leading or trailing whitespace. MailFrom turns the stored Email and SenderName
''' into the address object used for sending.
''' </summary>
Public Class MailAccountCollection : Inherits Generic.List(Of MailAccountItem) : Implements IDisposable

#Region " IDisposable Support "
    Private disposedValue As Boolean 
#End Region

#Region "変数定義"
    '内部インデックス
    Protected _index As Integer = 0
#End Region

    ''' <summary>
    ''' Frees no resources; it only marks the collection as disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub
    Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#Region "プロパティ定義"

#Region "インデクサ"
    ''' <summary>
    ''' Forwards to the base list; an index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As MailAccountItem
        Get
            Return MyBase.Item(index)
        End Get
        Set(ByVal value As MailAccountItem)
            MyBase.Item(index) = value
        End Set
    End Property
#End Region

#End Region

#Region "メソッド定義"
    ''' <summary>
    ''' The caller's items are modified in place, numbered in list order before the batch is
    ''' appended. For example, with _index at 0 and three items, they get 0, 1 and 2 and the counter
    ''' ends at 3.
    ''' </summary>
    Overloads Sub AddRange(ByRef items As Generic.List(Of MailAccountItem))
        For Each i As MailAccountItem In items
            i.Identity = _index
            _index += 1
        Next
        MyBase.AddRange(items)
    End Sub
    ''' <summary>
    ''' The item is stamped before it is stored, so its previous Identity is overwritten.
    ''' </summary>
    Overloads Sub Add(ByRef item As MailAccountItem)
        item.Identity = _index
        _index += 1
        MyBase.Add(item)
    End Sub
    ''' <summary>
    ''' 指定したIDを探し出します。
    ''' </summary>
    ''' <param name="identity">ID</param>
    ''' <returns>見つかればそのインスタンス それ以外はNothing</returns>
    ''' <remarks>見つからなければNothingをかえします。</remarks>
    Overloads Function FindId(ByRef identity As Integer) As MailAccountItem
        ' Linear scan; Identity values are unique only while every item enters through Add or
        ' AddRange.
        For Each ma As MailAccountItem In Me
            If ma.Identity.Equals(identity) Then Return ma
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' 指定したIDが保存されているかどうかを確かめ 保存されていれば削除します。
    ''' </summary>
    ''' <param name="identity">取り除く項目を指し示すID</param>
    ''' <remarks>存在しない場合 なにもしません。</remarks>
    Overloads Sub RemoveId(ByRef identity As Integer)
        ' The bound Count - 1 is evaluated once, so the loop must exit right after RemoveAt or it
        ' would index past the shortened list. Only the first match is removed.
        For index As Integer = 0 To Me.Count - 1
            If Me(index).Identity.Equals(identity) Then RemoveAt(index) : Exit Sub
        Next
    End Sub
    ''' <summary>
    ''' 指定した値を探し出します。
    ''' </summary>
    ''' <param name="accountNo">アカウントNO</param>
    ''' <param name="divisionNo">部課NO</param>
    ''' <returns>見つかればそのインスタンス それ以外はNothing</returns>
    ''' <remarks>見つからなければNothingをかえします。</remarks>
    Overloads Function FindKey(ByRef accountNo As Long, ByRef divisionNo As Long) As MailAccountItem
        ' The pair is not kept unique here, so when there are duplicates the earliest item in the
        ' list wins.
        For Each ma As MailAccountItem In Me
            ' Both numbers must match; an item that matches only the account or only the division
            ' is skipped.
            If ma.AccountNo.Equals(accountNo) AndAlso ma.DivisionNo.Equals(divisionNo) Then Return ma
        Next
        Return Nothing
    End Function
#End Region
End Class
''' <summary>
''' POPアカウント情報アイテムクラス
''' </summary>
''' <remarks></remarks>
Public Class MailAccountItem

#Region "変数定義"
    '内部インデックス
    Private _Identity As Integer = 0
    'アカウントNO
    Private _AccountNo As Long = 0
    '部課NO
    Private _DivisionNo As Long = 0
    '差出人 有名
    Protected _senderName As String = String.Empty
    'メールアドレス
    Protected _email As String = String.Empty
    'ログインアカウント
    Protected _account As String = String.Empty
    'パスワード
    Protected _password As String = String.Empty
    'POPサーバー
    Protected _popServer As String = String.Empty
    'POPポート番号
    Private _PopPortNo As Integer = 110
    'SMTPサーバー
    Protected _smtpServer As String = String.Empty
    'SMTPポート番号
    Private _SmtpPortNo As Integer = 25
    'SMTPポート認証(1:利用する/0:利用しない)
    Private _SmtpAuth As Integer = 0
    'SMTPログインアカウント
    Protected _smtpAccount As String = String.Empty
    'SMTPパスワード
    Protected _smtpPassword As String = String.Empty
    'サーバーに残せ(True/False)
    Private _ServerCopy As Boolean = True
    '削除期間(0:即時/1:１か月/2:開封後１週間)
    Private _ServerDelete As Integer = 0
    'タイムアウト時間
    Private _TimeOut As Integer = 60
#End Region

#Region "プロパティ定義"

    ''' <summary>
    ''' Set by the collection on Add or AddRange, so a value assigned before adding is replaced.
    ''' </summary>
    Public Property Identity() As Integer
        Get
            Return _Identity
        End Get
        Set(ByVal value As Integer)
            _Identity = value
        End Set
    End Property
    Public Property AccountNo() As Long
        Get
            Return _AccountNo
        End Get
        Set(ByVal value As Long)
            _AccountNo = value
        End Set
    End Property
    Public Property DivisionNo() As Long
        Get
            Return _DivisionNo
        End Get
        Set(ByVal value As Long)
            _DivisionNo = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new address object from Email on every read, so changing Email later is reflected
    ''' on the next read. SenderName becomes the friendly display name only when withFriendly is
    ''' True. With the default False, the address carries the bare email alone.
    ''' </summary>
    Public ReadOnly Property MailFrom(Optional ByVal withFriendly As Boolean = False) As Dart.PowerTCP.SecureMail.MailAddress
        Get
            Dim mAddr As New Dart.PowerTCP.SecureMail.MailAddress(Email)
            If withFriendly Then mAddr.Friendly = SenderName
            Return mAddr
        End Get
    End Property
    Public Property SenderName() As String
        Get
            Return _senderName
        End Get
        Set(ByVal value As String)
            ' Trims the value, so Nothing cannot be assigned without an exception. The same holds
            ' for every string property below.
            _senderName = value.Trim
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value.Trim
        End Set
    End Property

    Public Property Account() As String
        Get
            Return _account
        End Get
        Set(ByVal value As String)
            _account = value.Trim
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            ' Surrounding spaces are removed from the password too, so a password that really
            ' begins or ends with a space cannot be stored.
            _password = value.Trim
        End Set
    End Property

    Public Property PopServer() As String
        Get
            Return _popServer
        End Get
        Set(ByVal value As String)
            _popServer = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Starts at 110, the standard POP3 port.
    ''' </summary>
    Public Property PopPortNo() As Integer
        Get
            Return _PopPortNo
        End Get
        Set(ByVal value As Integer)
            _PopPortNo = value
        End Set
    End Property


    Public Property SmtpServer() As String
        Get
            Return _smtpServer
        End Get
        Set(ByVal value As String)
            _smtpServer = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Starts at 25, the standard SMTP port.
    ''' </summary>
    Public Property SmtpPortNo() As Integer
        Get
            Return _SmtpPortNo
        End Get
        Set(ByVal value As Integer)
            _SmtpPortNo = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer, not a Boolean, and passed through without range checks.
    ''' </summary>
    Public Property SmtpAuth() As Integer
        Get
            Return _SmtpAuth
        End Get
        Set(ByVal value As Integer)
            _SmtpAuth = value
        End Set
    End Property
    Public Property SmtpAccount() As String
        Get
            Return _smtpAccount
        End Get
        Set(ByVal value As String)
            _smtpAccount = value.Trim
        End Set
    End Property

    Public Property SmtpPassword() As String
        Get
            Return _smtpPassword
        End Get
        Set(ByVal value As String)
            _smtpPassword = value.Trim
        End Set
    End Property

    Public Property ServerCopy() As Boolean
        Get
            Return _ServerCopy
        End Get
        Set(ByVal value As Boolean)
            _ServerCopy = value
        End Set
    End Property
    ''' <summary>
    ''' No range check is made, so codes outside the documented set are stored as given.
    ''' </summary>
    Public Property ServerDelete() As Integer
        Get
            Return _ServerDelete
        End Get
        Set(ByVal value As Integer)
            _ServerDelete = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 60 and is stored without validation.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return _TimeOut
        End Get
        Set(ByVal value As Integer)
            _TimeOut = value
        End Set
    End Property

#End Region

End Class
