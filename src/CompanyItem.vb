''' <summary>
''' Keeps a list of company entries and stamps each one added through Add or AddRange with a
''' sequential Identity from the private _index counter, then finds or removes entries by that
''' Identity and finds them by division number. The counter only rises, so numbers freed by RemoveId
''' are not reused. Items added through a base List(Of CompanyItem) reference or through Insert skip
''' the stamping. Dispose releases nothing and only sets a flag.
''' </summary>
Public Class CompanyCollection : Inherits Generic.List(Of CompanyItem) : Implements IDisposable

#Region " IDisposable Support "
    Private disposedValue As Boolean
#End Region

#Region "変数定義"
    '内部インデックス
    Protected _index As Integer = 0
#End Region

    ''' <summary>
    ''' Frees no resources; the second call behaves the same as the first, since only the flag is
    ''' set.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub
    Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "プロパティ定義"

#Region "インデクサ"
    ''' <summary>
    ''' Forwards to the base list, so an index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As CompanyItem
        Get
            Return MyBase.Item(index)
        End Get
        Set(ByVal value As CompanyItem)
            MyBase.Item(index) = value
        End Set
    End Property
#End Region

#End Region

#Region "メソッド定義"
    ''' <summary>
    ''' Each item in the given list gets its Identity changed in list order before the batch is
    ''' appended. For example, with _index at 3 and two items, they get 3 and 4 and the counter ends
    ''' at 5.
    ''' </summary>
    Overloads Sub AddRange(ByRef items As Generic.List(Of CompanyItem))
        For Each i As CompanyItem In items
            i.Identity = _index
            _index += 1
        Next
        MyBase.AddRange(items)
    End Sub
    Overloads Sub Add(ByRef item As CompanyItem)
        item.Identity = _index
        _index += 1
        MyBase.Add(item)
    End Sub
    ''' <summary>
    ''' 指定したIDを探し出します。
    ''' </summary>
    ''' <param name="identity">ID</param>
    ''' <returns>見つかればそのインスタンス それ以外はNothing</returns>
    Overloads Function FindId(ByRef identity As Integer) As CompanyItem
        ' Linear scan that returns the first match.
        For Each ci As CompanyItem In Me
            If ci.Identity.Equals(identity) Then Return ci
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' 指定したIDが保存されているかどうかを確かめ 保存されていれば削除します。
    ''' </summary>
    ''' <param name="identity">取り除く項目を指し示すID</param>
    Overloads Sub RemoveId(ByRef identity As Integer)
        ' The loop bound is computed once, so Exit Sub after RemoveAt is needed: continuing would
        ' read past the shortened list. Only the first match is removed, and nothing happens when
        ' none is found.
        For index As Integer = 0 To Me.Count - 1
            If Me(index).Identity.Equals(identity) Then RemoveAt(index) : Exit Sub
        Next
    End Sub
    ''' <summary>
    ''' 指定した値を探し出します。
    ''' </summary>
    ''' <param name="divisionNo">部課NO</param>
    ''' <returns>見つかればそのインスタンス それ以外はNothing</returns>
    Overloads Function FindKey(ByRef divisionNo As Long) As CompanyItem
        ' DivisionNo is an Integer here and is widened to Long for the comparison. The first
        ' matching entry is returned.
        For Each ci As CompanyItem In Me
            If ci.DivisionNo = divisionNo Then Return ci
        Next
        Return Nothing
    End Function
#End Region
End Class

Public Class CompanyItem

#Region "プロパティ定義"

    Public Property Identity As Integer = 0
    Public Property DivisionNo As Integer = 0
    Public Property Company As String = String.Empty
    Public Property Email As String = String.Empty
    Public Property Tel As String = String.Empty
    Public Property Fax As String = String.Empty
    Public Property Address As String = String.Empty
    Public Property URL As String = String.Empty
    Public Property Ph_URL As String = String.Empty
    Public Property TodayStyle As Integer = 0
    ''' <summary>
    ''' Starts at 1, unlike the other numeric properties, which start at 0.
    ''' </summary>
    Public Property NewUpdate As Integer = 1

#End Region

End Class
