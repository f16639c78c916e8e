' Replaces "[[ %name% ]]" placeholders in a text with real values. ReplaceKey scans the text with
' GetFixedKeyFromText, then walks FIXED_KEY_INDEX from START to END. It fills the built-in keys
' from the contact and customer properties, from the current date, or from counts of B_物件 rows
' that GetBukkenCount reads and that are cached in fields. Placeholders still left are looked up
' in 固定キーマスタ by GetFixedKeyMast, whose モード column chooses between counting rows with a stored
' WHERE clause, evaluating a ＋/－ expression of other keys, or expanding a stored template with a
' fresh converter. Those lookups run through OleDbDataHelper on the Connection property, and a
' failing lookup query is logged and treated as zero or as no value.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

Imports RL3.Utilities

''' <summary>
''' An instance keeps state between calls: the cached counts and the mode-0 master cache live as
''' long as the object, so reusing one converter reuses earlier counts instead of querying again.
''' </summary>
Public Class FixedKeyConverter
    Implements IDisposable

    ' Flag detect duplicate calls
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Nothing is released here. The Connection is supplied from outside and is not closed, so
        ' the only effect is recording that the object was disposed.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    '固定キーデータメンバ
    Private _Company As String
    ''' <summary>
    ''' Company through CustPost hold the values written in place of the twelve contact and customer
    ''' placeholders. The constructor starts them as empty strings, so an unset property turns its
    ''' placeholder into nothing.
    ''' </summary>
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal Value As String)
            _Company = Value
        End Set
    End Property
    Private _Email As String
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property
    Private _Tel As String
    Public Property Tel() As String
        Get
            Return _Tel
        End Get
        Set(ByVal Value As String)
            _Tel = Value
        End Set
    End Property
    Private _Fax As String
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(ByVal Value As String)
            _Fax = Value
        End Set
    End Property
    Private _Address As String
    Public Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal Value As String)
            _Address = Value
        End Set
    End Property
    Private _URL As String
    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal Value As String)
            _URL = Value
        End Set
    End Property
    Private _Ph_URL As String
    Public Property Ph_URL() As String
        Get
            Return _Ph_URL
        End Get
        Set(ByVal Value As String)
            _Ph_URL = Value
        End Set
    End Property
    Private _CustName As String
    Public Property CustName() As String
        Get
            Return _CustName
        End Get
        Set(ByVal Value As String)
            _CustName = Value
        End Set
    End Property
    Private _TantoName As String
    Public Property TantoName() As String
        Get
            Return _TantoName
        End Get
        Set(ByVal Value As String)
            _TantoName = Value
        End Set
    End Property
    Private _CustOffice As String
    Public Property CustOffice() As String
        Get
            Return _CustOffice
        End Get
        Set(ByVal Value As String)
            _CustOffice = Value
        End Set
    End Property
    Private _CustSection As String
    Public Property CustSection() As String
        Get
            Return _CustSection
        End Get
        Set(ByVal Value As String)
            _CustSection = Value
        End Set
    End Property
    Private _CustPost As String
    Public Property CustPost() As String
        Get
            Return _CustPost
        End Get
        Set(ByVal Value As String)
            _CustPost = Value
        End Set
    End Property
    Private _Connection As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Each query method assigns this connection to OleDbDataHelper.Connection right before running
    ''' its SQL, and the nested converters built by GetFixedKeyMast receive the same object.
    ''' </summary>
    Public Property Connection() As System.Data.OleDb.OleDbConnection
        Get
            Return _Connection
        End Get
        Set(ByVal Value As System.Data.OleDb.OleDbConnection)
            _Connection = Value
        End Set
    End Property

    Private _TodayStyle As STRUCT_TODAY_STYLE
    ''' <summary>
    ''' Chooses the format GetTodayStyle produces for the today placeholder; the constructor sets
    ''' STYLE_MMDD.
    ''' </summary>
    Public Property TodayStyle() As STRUCT_TODAY_STYLE
        Get
            Return _TodayStyle
        End Get
        Set(ByVal Value As STRUCT_TODAY_STYLE)
            _TodayStyle = Value
        End Set
    End Property
    Private _NewUpdate As Integer
    ''' <summary>
    ''' Number of days, counting today, that the new-listing count looks back over. The constructor
    ''' sets 1, which means today only; see GetBukkenCount for how the date window is built.
    ''' </summary>
    Public Property NewUpdate() As Integer
        Get
            Return _NewUpdate
        End Get
        Set(ByVal Value As Integer)
            _NewUpdate = Value
        End Set
    End Property

    '固定キー定数
    Private Const FIXED_KEY_COMPANY As String = "[[ %会社名% ]]"
    ''' <summary>
    ''' Every placeholder has the exact form "[[ %name% ]]", with single spaces inside the brackets.
    ''' That is the shape the regular expression in GetFixedKeyFromText matches and the text Replace
    ''' searches for, so a differently spaced key in a document is not recognised.
    ''' </summary>
    Private Const FIXED_KEY_EMAIL As String = "[[ %Email% ]]"
    Private Const FIXED_KEY_TEL As String = "[[ %TEL% ]]"
    Private Const FIXED_KEY_FAX As String = "[[ %FAX% ]]"
    Private Const FIXED_KEY_ADDRESS As String = "[[ %住所% ]]"
    Private Const FIXED_KEY_URL As String = "[[ %URL% ]]"
    Private Const FIXED_KEY_PH_URL As String = "[[ %携帯用URL% ]]"
    Private Const FIXED_KEY_CUSTNAME As String = "[[ %顧客名% ]]"
    Private Const FIXED_KEY_TANTONAME As String = "[[ %担当者% ]]"
    Private Const FIXED_KEY_CUSTOFFICE As String = "[[ %勤務先% ]]"
    Private Const FIXED_KEY_CUSTSECTION As String = "[[ %部署名% ]]"
    Private Const FIXED_KEY_CUSTPOST As String = "[[ %役職% ]]"
    Private Const FIXED_KEY_TODAY As String = "[[ %本日% ]]"
    Private Const FIXED_KEY_ALL_COUNT As String = "[[ %全物件数% ]]"
    Private Const FIXED_KEY_OPEN_COUNT As String = "[[ %空き物件数% ]]"
    Private Const FIXED_KEY_REACH_COUNT As String = "[[ %成約物件数% ]]"
    Private Const FIXED_KEY_SYODAN_COUNT As String = "[[ %商談中件数% ]]"
    Private Const FIXED_KEY_HPUP_COUNT As String = "[[ %HP公開数% ]]"
    Private Const FIXED_KEY_NONE_HPUP_COUNT As String = "[[ %HP未公開数% ]]"
    Private Const FIXED_KEY_NEW_COUNT As String = "[[ %新着全物件数% ]]"
    Private Const FIXED_KEY_MEMBER_COUNT As String = "[[ %会員物件数% ]]"

    '固定キーの種別
    Public Enum FIXED_KEY_INDEX
        ''' <summary>
        ''' START and END lie outside the placeholder range so ReplaceKey's loop can run from one to
        ''' the other. GetFixedKey returns an empty string for them, and ReplaceKey's Select gives
        ''' them an empty case.
        ''' </summary>
        KEY_INDEX_START = -1
        KEY_INDEX_COMPANY = 0
        KEY_INDEX_EMAIL = 1
        KEY_INDEX_TEL = 2
        KEY_INDEX_FAX = 3
        KEY_INDEX_ADDRESS = 4
        KEY_INDEX_URL = 5
        KEY_INDEX_PH_URL = 6
        KEY_INDEX_CUSTNAME = 7
        KEY_INDEX_TANTONAME = 8
        KEY_INDEX_CUSTOFFICE = 9
        KEY_INDEX_CUSTSECTION = 10
        KEY_INDEX_CUSTPOST = 11
        KEY_INDEX_TODAY = 12
        KEY_INDEX_ALL_COUNT = 13
        KEY_INDEX_OPEN_COUNT = 14
        KEY_INDEX_REACH_COUNT = 15
        KEY_INDEX_SYODAN_COUNT = 16
        KEY_INDEX_HPUP_COUNT = 17
        KEY_INDEX_NONE_HPUP_COUNT = 18
        KEY_INDEX_NEW_COUNT = 19
        KEY_INDEX_MEMBER_COUNT = 20
        KEY_INDEX_END = 21
    End Enum

    ''' <summary>
    ''' The values match the モード column of 固定キーマスタ as GetFixedKeyMast reads it: 0 counts rows with a
    ''' stored query, 1 evaluates an expression of other keys, 2 expands a stored template.
    ''' GetCountFromFixedKey writes the numeric value straight into its WHERE clause.
    ''' </summary>
    Public Enum FIXED_KEY_MAKEMODE
        enmBukkenSearch = 0
        enmUseFixedKey = 1
        enmFreeMake = 2
    End Enum

    '先頭でしか使用しない物件件数
    Private _matchKey() As String
    ''' <summary>
    ''' Each count field starts empty and is filled by the first ReplaceKey pass that needs it, so a
    ''' count is queried at most once per instance. A result of "0" is not empty and is kept as
    ''' well.
    ''' </summary>
    Private _souBukken As String
    Private _akiBukken As String
    Private _seiyakuBukken As String
    Private _syoudanBukken As String
    Private _hpKoukai As String
    Private _hpMiKoukai As String
    Private _newBukken As String
    Private _kaiinBukken As String

    ''' <summary>
    ''' Cache of mode-0 master keys already counted, filled by GetFixedKeyMast. The constructor
    ''' sizes it to one element whose Name is Nothing, so real entries start at index 1 and the
    ''' lookup loop never runs over an empty array.
    ''' </summary>
    Private _keyCollection() As KeyCollections

    Private Structure KeyCollections
        Dim Name As String
        Dim Value As String
    End Structure

    ''' <summary>
    ''' Date formats for the today placeholder: the STYLE_ ones use slashes, the JAPAN_ ones use 年月日
    ''' markers, and JAPAN_STYLE writes the Japanese era.
    ''' </summary>
    Public Enum STRUCT_TODAY_STYLE
        STYLE_MMDD = 0
        STYLE_YYMMDD = 1
        STYLE_YYYYMMDD = 2
        JAPAN_MMDD = 3
        JAPAN_YYMMDD = 4
        JAPAN_YYYYMMDD = 5
        JAPAN_STYLE = 6
    End Enum

    Private Const FUJITUBO As Single = 0.3025
    Private Const S_KODATE As Long = 0
    Private Const S_MANSYON As Long = 1
    Private Const S_TOCHI As Long = 2
    Private Const S_ZENBU As Long = 3
    Private Const S_ICHIBU As Long = 4
    Private Const K_SYMBOL As String = "k"
    Private Const M_SYMBOL As String = "m"
    Private Const T_SYMBOL As String = "t"
    Private Const Z_SYMBOL As String = "z"
    Private Const I_SYMBOL As String = "i"

    ''' <summary>
    ''' Gives every string property and count cache an empty value rather than Nothing. ReplaceKey's
    ''' String.Empty tests rely on this to decide whether a count has already been fetched.
    ''' </summary>
    Public Sub New()
        Company = String.Empty
        Email = String.Empty
        Tel = String.Empty
        Fax = String.Empty
        Address = String.Empty
        URL = String.Empty
        Ph_URL = String.Empty
        CustName = String.Empty
        TantoName = String.Empty
        CustOffice = String.Empty
        CustSection = String.Empty
        CustPost = String.Empty
        Connection = Nothing
        TodayStyle = STRUCT_TODAY_STYLE.STYLE_MMDD
        NewUpdate = 1

        _matchKey = Nothing

        _souBukken = String.Empty
        _akiBukken = String.Empty
        _seiyakuBukken = String.Empty
        _syoudanBukken = String.Empty
        _hpKoukai = String.Empty
        _hpMiKoukai = String.Empty
        _newBukken = String.Empty
        _kaiinBukken = String.Empty

        _keyCollection = Nothing
        ReDim _keyCollection(0)
    End Sub

    ''' <summary>
    ''' Maps an index to its placeholder text. START, END or any value outside 0 to 20 yields an
    ''' empty string.
    ''' </summary>
    Public Function GetFixedKey(ByVal Index As FIXED_KEY_INDEX) As String
        Select Case Index
            Case FIXED_KEY_INDEX.KEY_INDEX_COMPANY
                Return FIXED_KEY_COMPANY
            Case FIXED_KEY_INDEX.KEY_INDEX_EMAIL
                Return FIXED_KEY_EMAIL
            Case FIXED_KEY_INDEX.KEY_INDEX_TEL
                Return FIXED_KEY_TEL
            Case FIXED_KEY_INDEX.KEY_INDEX_FAX
                Return FIXED_KEY_FAX
            Case FIXED_KEY_INDEX.KEY_INDEX_ADDRESS
                Return FIXED_KEY_ADDRESS
            Case FIXED_KEY_INDEX.KEY_INDEX_URL
                Return FIXED_KEY_URL
            Case FIXED_KEY_INDEX.KEY_INDEX_PH_URL
                Return FIXED_KEY_PH_URL
            Case FIXED_KEY_INDEX.KEY_INDEX_CUSTNAME
                Return FIXED_KEY_CUSTNAME
            Case FIXED_KEY_INDEX.KEY_INDEX_TANTONAME
                Return FIXED_KEY_TANTONAME
            Case FIXED_KEY_INDEX.KEY_INDEX_CUSTOFFICE
                Return FIXED_KEY_CUSTOFFICE
            Case FIXED_KEY_INDEX.KEY_INDEX_CUSTSECTION
                Return FIXED_KEY_CUSTSECTION
            Case FIXED_KEY_INDEX.KEY_INDEX_CUSTPOST
                Return FIXED_KEY_CUSTPOST
            Case FIXED_KEY_INDEX.KEY_INDEX_TODAY
                Return FIXED_KEY_TODAY
            Case FIXED_KEY_INDEX.KEY_INDEX_ALL_COUNT
                Return FIXED_KEY_ALL_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_OPEN_COUNT
                Return FIXED_KEY_OPEN_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_REACH_COUNT
                Return FIXED_KEY_REACH_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_SYODAN_COUNT
                Return FIXED_KEY_SYODAN_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_HPUP_COUNT
                Return FIXED_KEY_HPUP_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_NONE_HPUP_COUNT
                Return FIXED_KEY_NONE_HPUP_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_NEW_COUNT
                Return FIXED_KEY_NEW_COUNT
            Case FIXED_KEY_INDEX.KEY_INDEX_MEMBER_COUNT
                Return FIXED_KEY_MEMBER_COUNT
            Case Else
                Return String.Empty
        End Select
    End Function

    '機能       書かれている固定キーを実データに置き換える
    '戻り値     置換後の文字列
    '引数       strText     : 処理対象の文字列
    '           blnPrev     : 先頭処理の場合True
    Public Function ReplaceKey _
        (ByRef strText As String, _
         Optional ByVal intSelectKey As FIXED_KEY_INDEX = FIXED_KEY_INDEX.KEY_INDEX_START, _
         Optional ByVal blnPrevInstance As Boolean = False, _
         Optional ByVal BukkenNum As String = "") As String
        ' The result is built in the copy strBuff and returned, so the caller's string is only
        ' read. Built-in keys are replaced first, in enum order. The placeholders left after that
        ' pass are treated as master keys.
        Dim i As Integer
        Dim strData As String = String.Empty
        Dim strKey As String = String.Empty
        Dim strBuff As String = String.Empty

        Dim blnFlg As Boolean

        '渡された文字列が空なら処理終わり
        If strText = "" Then Return strText

        '文字列中に固定キーがあるかを調査
        blnFlg = GetFixedKeyFromText(strText)
        ' A text without any placeholder is returned as it is, without touching the database.
        If blnFlg = False Then Return strText

        strBuff = strText
        '固定キーに対応するデータを取得
        For i = FIXED_KEY_INDEX.KEY_INDEX_START To FIXED_KEY_INDEX.KEY_INDEX_END
            ' Rescanning before each pass stops the loop as soon as no placeholder is left. It
            ' also refreshes _matchKey with the placeholders still present, so the scan at the top
            ' of the final pass leaves only those the built-in cases did not replace.
            If GetFixedKeyFromText(strBuff) = False Then Exit For

            strData = String.Empty
            ' Each built-in case sets the replacement value and the placeholder it replaces.
            ' strData is reset before the Select, so a case that sets no value inserts an empty
            ' string.
            Select Case i
                '定型キーの範囲でない場合はここ
                Case FIXED_KEY_INDEX.KEY_INDEX_START, _
                    FIXED_KEY_INDEX.KEY_INDEX_END
                Case FIXED_KEY_INDEX.KEY_INDEX_COMPANY
                    strData = Me.Company
                    strKey = FIXED_KEY_COMPANY
                Case FIXED_KEY_INDEX.KEY_INDEX_EMAIL
                    strData = Me.Email
                    strKey = FIXED_KEY_EMAIL
                Case FIXED_KEY_INDEX.KEY_INDEX_TEL
                    strData = Me.Tel
                    strKey = FIXED_KEY_TEL
                Case FIXED_KEY_INDEX.KEY_INDEX_FAX
                    strData = Me.Fax
                    strKey = FIXED_KEY_FAX
                Case FIXED_KEY_INDEX.KEY_INDEX_ADDRESS
                    strData = Me.Address
                    strKey = FIXED_KEY_ADDRESS
                Case FIXED_KEY_INDEX.KEY_INDEX_URL
                    strData = Me.URL
                    strKey = FIXED_KEY_URL
                Case FIXED_KEY_INDEX.KEY_INDEX_PH_URL
                    strData = Me.Ph_URL
                    strKey = FIXED_KEY_PH_URL
                Case FIXED_KEY_INDEX.KEY_INDEX_CUSTNAME
                    strData = Me.CustName
                    strKey = FIXED_KEY_CUSTNAME
                Case FIXED_KEY_INDEX.KEY_INDEX_TANTONAME
                    strData = Me.TantoName
                    strKey = FIXED_KEY_TANTONAME
                Case FIXED_KEY_INDEX.KEY_INDEX_CUSTOFFICE
                    strData = Me.CustOffice
                    strKey = FIXED_KEY_CUSTOFFICE
                Case FIXED_KEY_INDEX.KEY_INDEX_CUSTSECTION
                    strData = Me.CustSection
                    strKey = FIXED_KEY_CUSTSECTION
                Case FIXED_KEY_INDEX.KEY_INDEX_CUSTPOST
                    strData = Me.CustPost
                    strKey = FIXED_KEY_CUSTPOST
                Case FIXED_KEY_INDEX.KEY_INDEX_TODAY
                    strData = GetTodayStyle()
                    strKey = FIXED_KEY_TODAY
                Case FIXED_KEY_INDEX.KEY_INDEX_ALL_COUNT
                    ' The count is fetched from B_物件 only when this placeholder's turn comes and
                    ' the cached field is still empty. The seven count cases below follow the same
                    ' pattern.
                    If _souBukken = String.Empty Then
                        _souBukken = GetBukkenCount(i)
                    End If
                    strData = _souBukken
                    strKey = FIXED_KEY_ALL_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_OPEN_COUNT
                    If _akiBukken = String.Empty Then
                        _akiBukken = GetBukkenCount(i)
                    End If
                    strData = _akiBukken
                    strKey = FIXED_KEY_OPEN_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_REACH_COUNT
                    If _seiyakuBukken = String.Empty Then
                        _seiyakuBukken = GetBukkenCount(i)
                    End If
                    strData = _seiyakuBukken
                    strKey = FIXED_KEY_REACH_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_SYODAN_COUNT
                    If _syoudanBukken = String.Empty Then
                        _syoudanBukken = GetBukkenCount(i)
                    End If
                    strData = _syoudanBukken
                    strKey = FIXED_KEY_SYODAN_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_HPUP_COUNT
                    If _hpKoukai = String.Empty Then
                        _hpKoukai = GetBukkenCount(i)
                    End If
                    strData = _hpKoukai
                    strKey = FIXED_KEY_HPUP_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_NONE_HPUP_COUNT
                    If _hpMiKoukai = String.Empty Then
                        _hpMiKoukai = GetBukkenCount(i)
                    End If
                    strData = _hpMiKoukai
                    strKey = FIXED_KEY_NONE_HPUP_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_NEW_COUNT
                    If _newBukken = String.Empty Then
                        _newBukken = GetBukkenCount(i)
                    End If
                    strData = _newBukken
                    strKey = FIXED_KEY_NEW_COUNT
                Case FIXED_KEY_INDEX.KEY_INDEX_MEMBER_COUNT
                    If _kaiinBukken = String.Empty Then
                        _kaiinBukken = GetBukkenCount(i)
                    End If
                    strData = _kaiinBukken
                    strKey = FIXED_KEY_MEMBER_COUNT
            End Select
            ' Replace from position 1 with the default count swaps every occurrence, so a
            ' placeholder written several times is filled everywhere in one pass.
            strBuff = Replace(strBuff, strKey, strData, 1, , )
        Next

        ' _matchKey now lists the placeholders the built-in keys did not cover, in text order,
        ' with repeats when a key occurs more than once.
        If _matchKey Is Nothing = False Then
            For i = 0 To _matchKey.GetUpperBound(0)
                If _matchKey.GetUpperBound(0) >= i Then
                    ' Each leftover placeholder is resolved through 固定キーマスタ. An empty result
                    ' leaves the placeholder in the text, so unknown keys stay visible in the
                    ' output.
                    strData = GetFixedKeyMast(_matchKey(i), blnPrevInstance)
                    strKey = _matchKey(i)
                    If strData <> String.Empty Then
                        strBuff = Replace(strBuff, strKey, strData, 1, , )
                    End If
                End If
            Next
        End If

        Return strBuff
    End Function

    ''' <summary>
    ''' Collects every placeholder in strText into _matchKey and reports whether any was found. The
    ''' array is discarded first, so it reflects only the latest text scanned; ReplaceKey depends on
    ''' this after its loop.
    ''' </summary>
    Private Function GetFixedKeyFromText(ByRef strText As String) As Boolean
        Dim lngCount As Integer = 0
        Dim blnFlg As Boolean

        '配列をクリア
        _matchKey = Nothing

        'パターンに適合するものを返す
        Dim reg As New Regex("\[\[ \%.*?\% \]\]", RegexOptions.Multiline Or RegexOptions.IgnoreCase)

        ' The lazy .*? ends each match at the first following "% ]]". Two placeholders on one line
        ' therefore give two matches rather than one match spanning both.
        Try
            With reg
                If .IsMatch(strText) = True Then
                    For Each itm As Match In .Matches(strText)
                        ' _matchKey is Nothing before the first match because it was cleared
                        ' above.
                        If _matchKey Is Nothing = True Then
                            lngCount = 0
                        Else
                            ' The array grows by one slot per match: the first match creates index
                            ' 0, and each later one is appended at UBound + 1.
                            lngCount = UBound(_matchKey) + 1
                        End If
                        ReDim Preserve _matchKey(lngCount)
                        _matchKey(lngCount) = itm.Value
                    Next
                    blnFlg = True
                Else
                    blnFlg = False
                End If
            End With
        Catch ex As Exception
            Logger.WarnOut("[FixedKeyConverter][GetFixedKeyFromText->Catch]", ex, Nothing, "", 0)
            ' The exception is logged and rethrown. Unlike the lookup methods, a failure here
            ' reaches ReplaceKey's caller.
            Throw
        Finally
            reg = Nothing
        End Try


        Return blnFlg
    End Function

    ''' <summary>
    ''' Resolves one leftover placeholder by reading its row in 固定キーマスタ and acting on the モード
    ''' column. It returns an empty string when the key has no row, when mode 2 is skipped, or when
    ''' any step throws, because the outer Catch logs the error and swallows it.
    ''' </summary>
    Private Function GetFixedKeyMast(ByRef strKey As String, Optional ByVal blnPrevInstance As Boolean = False) As String
        'IN  : key：問い合わせ元の文書
        '      blnPrevInstance：先頭のインスタンスか否か
        'OUT : fixed key value
        Dim tbReturn As DataTable = Nothing
        Dim strSQL As String = String.Empty
        Dim strData As String = String.Empty

        Try
            Dim ii As Integer

            'パターンマッチにより固定キーマスタから該当するデータを抽出
            strSQL = "SELECT * FROM 固定キーマスタ WHERE 固定キー = '" & Replace(strKey, "'", "''") & "'"
            ' The key is embedded in the SQL literal with its quotes doubled, and the helper is
            ' pointed at this instance's connection just before the query.
            OleDbDataHelper.Connection = Me.Connection
            tbReturn = OleDbDataHelper.SelectQuery(strSQL)

            'データを取得
            If tbReturn IsNot Nothing AndAlso tbReturn.Rows.Count > 0 Then
                ' If the master holds several rows for the key, only the first is used.
                With tbReturn.Rows(0)
                    Select Case CType(.Item("モード"), Integer)
                        ' Mode 0: the stored definition is a query, and the rows matching its
                        ' WHERE clause are counted. The result is cached in _keyCollection by key,
                        ' so later uses of the same key on this instance skip the query; a cache
                        ' hit jumps straight to ExitLoop1.
                        Case 0
                            '物件検索　( → strData = 物件件数＋他の固定キー)

                            '格納されているかを調べる
                            For ii = 0 To _keyCollection.GetUpperBound(0)
                                If _keyCollection(ii).Name = strKey Then
                                    strData = _keyCollection(ii).Value
                                    GoTo ExitLoop1
                                End If
                            Next

                            'カウントを取得
                            strData = GetBukkenSearchData(.Item("固定キー定義").ToString).ToString

                            ' The cache grows by one slot, and the new entry is written at the new
                            ' upper bound.
                            ReDim Preserve _keyCollection(UBound(_keyCollection) + 1)
                            _keyCollection(UBound(_keyCollection)).Name = strKey
                            _keyCollection(UBound(_keyCollection)).Value = strData
                        ' Mode 1: the definition is an expression of tokens separated by
                        ' full-width spaces, such as key ＋ key, which GetUseFixedKeyData
                        ' evaluates.
                        Case 1
                            '他の固定キーを参考にする
                            strData = GetUseFixedKeyData(.Item("固定キー定義").ToString).ToString
                        ' Mode 2: the definition is template text that may itself contain
                        ' placeholders. It is expanded only when blnPrevInstance is False and the
                        ' definition is not blank; otherwise strData stays empty and the
                        ' placeholder remains in the text.
                        Case 2
                            '特殊キーなし（再帰呼び出し　→ strData = [文書→固定キーマスタ],[自由入力])

                            If Not blnPrevInstance And Trim(.Item("固定キー定義").ToString) <> "" Then
                                ' A separate converter is used because ReplaceKey resets _matchKey
                                ' and fills the count fields. Running the template on this
                                ' instance would replace the _matchKey array the calling loop is
                                ' still walking. All settings are copied, so the template sees the
                                ' same values and the same connection.
                                Using cv As New FixedKeyConverter
                                    Try
                                        cv.Connection = Me._Connection
                                        cv.Company = Me._Company
                                        cv.Email = Me._Email
                                        cv.Tel = Me._Tel
                                        cv.Fax = Me._Fax
                                        cv.Address = Me._Address
                                        cv.URL = Me._URL
                                        cv.Ph_URL = Me._Ph_URL
                                        cv.CustName = Me._CustName
                                        cv.TantoName = Me._TantoName
                                        cv.CustOffice = Me._CustOffice
                                        cv.CustSection = Me._CustSection
                                        cv.CustPost = Me._CustPost
                                        cv.TodayStyle = Me._TodayStyle
                                        cv.NewUpdate = Me._NewUpdate
                                        ' The nested call uses the default arguments, so
                                        ' blnPrevInstance is False inside it.
                                        strData = cv.ReplaceKey(.Item("固定キー定義").ToString)
                                    Catch ex As Exception
                                        ' A failure while expanding the template is logged and
                                        ' leaves strData empty; the Using block still disposes the
                                        ' nested converter.
                                        Logger.WarnOut("[FixedKeyConverter][GetFixedKeyMast->Catch]", ex, Nothing, "", 0)
                                    End Try
                                End Using
                            End If
                    End Select
' Both the normal path and the mode-0 cache hit arrive here to return strData.
ExitLoop1:
                    'データ取得が出来た場合はここ
                    GetFixedKeyMast = strData
                End With
            Else
                GetFixedKeyMast = String.Empty
            End If
        Catch ex As Exception
            Logger.WarnOut("[FixedKeyConverter][GetFixedKeyMast->Catch]", ex, Nothing, "", 0)
            GetFixedKeyMast = String.Empty
        Finally
            ' The table is disposed on every path, including after a caught error.
            If tbReturn IsNot Nothing Then
                tbReturn.Dispose()
                tbReturn = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Looks up a key restricted to one モード. For mode 0 it returns the row count of the stored
    ''' query as text, and for mode 1 the raw definition, which the caller then evaluates. For mode
    ''' 2, or when no row matches, it returns an empty string; errors are logged and also give an
    ''' empty string.
    ''' </summary>
    Private Function GetCountFromFixedKey(ByRef strKey As String, Optional ByVal enmMode As FIXED_KEY_MAKEMODE = FIXED_KEY_MAKEMODE.enmBukkenSearch) As String
        Dim tbReturn As DataTable = Nothing
        Dim strSQL As String = String.Empty
        Dim strData As String = String.Empty

        Try
            'パターンマッチにより固定キーマスタから該当するデータを抽出
            strSQL = "SELECT * " & _
                     "FROM 固定キーマスタ " & _
                     "WHERE モード=" & CType(enmMode, String) & " " & _
                     "AND 固定キー='" & Replace(strKey, "'", "''") & "'"
            OleDbDataHelper.Connection = Me.Connection
            tbReturn = OleDbDataHelper.SelectQuery(strSQL)
            'データを取得
            If tbReturn IsNot Nothing AndAlso tbReturn.Rows.Count > 0 Then
                If enmMode = FIXED_KEY_MAKEMODE.enmBukkenSearch Then
                    strData = GetBukkenSearchData(tbReturn.Rows(0).Item("固定キー定義").ToString).ToString
                ElseIf enmMode = FIXED_KEY_MAKEMODE.enmUseFixedKey Then
                    strData = tbReturn.Rows(0).Item("固定キー定義").ToString
                End If
            End If
            Return strData
        Catch ex As Exception
            Logger.WarnOut("[FixedKeyConverter][GetCountFromFixedKey->Catch]", ex, Nothing, "", 0)
            Return String.Empty
        Finally
            If tbReturn IsNot Nothing Then
                tbReturn.Dispose()
                tbReturn = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the B_物件 rows, joined to both agent queries, that satisfy the WHERE clause taken from
    ''' strSQL. The SELECT list and any ORDER BY of the given statement are dropped and replaced by
    ''' the fixed query below. An empty strSQL, a null table or an error gives 0.
    ''' </summary>
    Public Function GetBukkenSearchData _
        (ByRef strSQL As String, _
         Optional ByVal strCountField As String = "物件番号") _
        As Long
        Dim tbReturn As DataTable = Nothing
        Dim lngReturn As Long
        If strSQL = "" Then Return 0

        Dim strWhere As String = String.Empty
        Dim intWhereIdx As Integer = 0
        Dim intOrderIdx As Integer = 0
        Dim strSQLAll As String = String.Empty

        Try
            ' Without a WHERE, strWhere stays empty and every joined row is counted.
            intWhereIdx = InStr(strSQL, "WHERE")
            intOrderIdx = InStr(strSQL, "ORDER")
            If intWhereIdx > 0 Then
                If intOrderIdx > 0 Then
                    ' Example: for "SELECT * FROM B_物件 WHERE 物件分類=0 ORDER BY 物件番号", WHERE is found
                    ' at character 20 and ORDER at 33. Mid then copies 13 characters, "WHERE
                    ' 物件分類=0 ", trailing space included.
                    strWhere = Mid(strSQL, intWhereIdx, intOrderIdx - intWhereIdx)
                Else
                    ' Without ORDER the copy runs to the end of strSQL.
                    strWhere = Mid(strSQL, intWhereIdx, Len(strSQL) - intWhereIdx + 1)
                End If
            End If

            ' The kept WHERE clause is appended after the second join, so the column names in it
            ' are resolved against this joined query.
            strSQLAll = "SELECT B_物件.*,Q_元付業者.元付業者名,Q_元付業者.元付業者Tel,Q_元付業者.元付業者Fax," & _
                           "Q_元付業者.元付業者Email,Q_元付業者.元付業者URL,Q_元付業者.元付業者携帯電話," & _
                           "Q_客付業者.客付業者名,Q_客付業者.客付業者Tel,Q_客付業者.客付業者Fax," & _
                           "Q_客付業者.客付業者Email,Q_客付業者.客付業者URL,Q_客付業者.客付業者携帯電話 " & _
                        "FROM (B_物件 " & _
                            "LEFT JOIN Q_元付業者 " & _
                                "ON B_物件.元付業者No=Q_元付業者.元付業者番号) " & _
                            "LEFT JOIN Q_客付業者 " & _
                                "ON B_物件.客付業者No = Q_客付業者.客付業者番号 " & strWhere
            OleDbDataHelper.Connection = Me._Connection
            tbReturn = OleDbDataHelper.SelectQuery(strSQLAll)

            If tbReturn IsNot Nothing Then
                ' The count is the number of rows the helper returns for the joined query.
                lngReturn = tbReturn.Rows.Count
            Else
                lngReturn = 0
            End If

            Return lngReturn
        Catch ex As Exception
            Logger.WarnOut("[FixedKeyConverter][GetBukkenSearchData->Catch]", ex, Nothing, "", 0)
            Return 0
        Finally
            If tbReturn IsNot Nothing Then
                tbReturn.Dispose()
                tbReturn = Nothing
            End If
        End Try
    End Function

    Private Function GetUseFixedKeyData(ByRef strData As String) As Long
        Dim strTokens() As String = Nothing
        Dim intIdx As Integer
        Dim lngReturn As Long
        Dim strReturn As String

        strTokens = Split(strData, ChrW(&H3000))
        ' A single token, meaning no separator at all, yields 0 without any lookup.
        If strTokens.GetUpperBound(0) <= 0 Then Return 0
        lngReturn = 0
        strReturn = String.Empty
        'strTokens(0)がマスタ固定キーとは限らないのであらかじめ置換しておく
        For intIdx = 0 To strTokens.GetUpperBound(0)
            ' A token counts as a placeholder if it contains "[[ %" anywhere.
            If InStr(1, strTokens(intIdx), "[[ %") <> 0 Then
                ' The key is tried as a mode-0 count first. If that yields nothing, it is read as
                ' a mode-1 expression and its definition is evaluated recursively, so one
                ' expression can build on another.
                strReturn = GetCountFromFixedKey(strTokens(intIdx))
                If strReturn = "" Then
                    strReturn = GetCountFromFixedKey(strTokens(intIdx), FIXED_KEY_MAKEMODE.enmUseFixedKey)
                    If strReturn <> "" Then
                        strReturn = GetUseFixedKeyData(strReturn).ToString
                    End If
                ElseIf strReturn = "Nothing" Then
                    strReturn = ""
                End If
                strTokens(intIdx) = strReturn
            End If
        Next

        ' The conversions are not guarded: a token that is not a number, or an operator in the
        ' last position, throws. The exception travels to GetFixedKeyMast's Catch, which logs it
        ' and returns an empty string.
        lngReturn = CType(strTokens(0), Long)
        For intIdx = 0 To strTokens.GetUpperBound(0)
            ' Tokens other than the two operators, including the operands already used, are passed
            ' over. Operators are applied left to right with no precedence.
            If strTokens(intIdx) = "＋" Then
                lngReturn = lngReturn + CType(strTokens(intIdx + 1), Long)
            ElseIf strTokens(intIdx) = "－" Then
                lngReturn = lngReturn - CType(strTokens(intIdx + 1), Long)
            End If
        Next

        Return lngReturn
    End Function

    ''' <summary>
    ''' Returns the current date in the format chosen by TodayStyle. The invariant format info keeps
    ''' "/" as the separator whatever the machine's culture is. A TodayStyle outside the defined
    ''' values returns an empty string.
    ''' </summary>
    Public Function GetTodayStyle() As String

        Select Case TodayStyle
            Case STRUCT_TODAY_STYLE.STYLE_YYYYMMDD
                Return Date.Now.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Case STRUCT_TODAY_STYLE.STYLE_YYMMDD
                Return Date.Now.ToString("yy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Case STRUCT_TODAY_STYLE.STYLE_MMDD
                Return Date.Now.ToString("MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Case STRUCT_TODAY_STYLE.JAPAN_YYYYMMDD
                Return Date.Now.ToString("yyyy年MM月dd日", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Case STRUCT_TODAY_STYLE.JAPAN_YYMMDD
                Return Date.Now.ToString("yy年MM月dd日", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Case STRUCT_TODAY_STYLE.JAPAN_MMDD
                Return Date.Now.ToString("MM月dd日", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Case STRUCT_TODAY_STYLE.JAPAN_STYLE
                ' gg prints the era name and yy the year within that era.
                Return ConvWareki(Date.Now, "ggyy年MM月dd日")
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Formats a date with a ja-JP culture whose calendar is switched to the Japanese era calendar.
    ''' It then shortens the four listed era names to one Latin letter each; any other era name
    ''' stays as formatted.
    ''' </summary>
    Private Function ConvWareki(ByVal arg As Date, ByRef DateStyle As String) As String

        Dim sReturn As String = ""

        '日本語の和暦に変換
        Dim jpCalendar As New System.Globalization.CultureInfo("ja-JP", True)
        ' Without this replacement ja-JP formats with the Gregorian calendar, and the era pattern
        ' would not produce era years.
        jpCalendar.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar

        ' ex. 平成16年04月01日
        sReturn = arg.ToString(DateStyle, jpCalendar)
        sReturn = sReturn.Replace("大正", "T")
        sReturn = sReturn.Replace("明治", "M")
        sReturn = sReturn.Replace("昭和", "S")
        sReturn = sReturn.Replace("平成", "H")

        Return sReturn

    End Function

    ''' <summary>
    ''' Runs a fixed COUNT query on B_物件 for one of the eight count indices and returns the single
    ''' カウント value as text. Any other index, a null table or an error returns "0".
    ''' </summary>
    Private Function GetBukkenCount(ByVal Index As Integer) As String
        Dim tbReturn As DataTable = Nothing
        Dim strSQL As String = String.Empty

        Try
            Select Case Index
                Case FIXED_KEY_INDEX.KEY_INDEX_ALL_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件"
                Case FIXED_KEY_INDEX.KEY_INDEX_OPEN_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 WHERE 物件分類=0"
                Case FIXED_KEY_INDEX.KEY_INDEX_REACH_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 WHERE 物件分類=2"
                Case FIXED_KEY_INDEX.KEY_INDEX_SYODAN_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 WHERE 物件分類=1"
                Case FIXED_KEY_INDEX.KEY_INDEX_HPUP_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 WHERE HP公開=TRUE AND 物件分類<>3"
                Case FIXED_KEY_INDEX.KEY_INDEX_NONE_HPUP_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 WHERE HP公開=FALSE AND 物件分類<>3"
                Case FIXED_KEY_INDEX.KEY_INDEX_NEW_COUNT
                    ' The window runs from NewUpdate - 1 days ago to today: NewUpdate 1 gives
                    ' today only, and NewUpdate 7 gives today and the six days before. Both ends
                    ' are yy/MM/dd strings, compared against 登録日 inside quotes.
                    Dim StartDay As String = Date.Now.AddDays(-1 * (NewUpdate - 1)).ToString("yy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
                    Dim EndDay As String = Date.Now.ToString("yy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 " & _
                             "WHERE 登録日>='" & StartDay & "' AND 登録日<='" & EndDay & "' " & _
                             "AND 物件分類=0"
                Case FIXED_KEY_INDEX.KEY_INDEX_MEMBER_COUNT
                    strSQL = "SELECT COUNT(1) AS カウント FROM B_物件 " & _
                             "WHERE 公開オプション=2"
                Case Else
                    Return "0"
            End Select

            OleDbDataHelper.Connection = Me._Connection
            tbReturn = OleDbDataHelper.SelectQuery(strSQL)
            If tbReturn Is Nothing = True Then
                Return "0"
            Else
                ' A COUNT query returns one row, so row 0 holds the result.
                Return tbReturn.Rows(0)("カウント").ToString
            End If
        Catch ex As Exception
            Logger.WarnOut("[FixedKeyConverter][GetBukkenCount->Catch]", ex, Nothing, "", 0)
            Return "0"
        Finally
            If tbReturn IsNot Nothing Then
                tbReturn.Dispose()
                tbReturn = Nothing
            End If
        End Try
    End Function

End Class
