''' <summary>
''' アイテム基底クラス
''' </summary>
''' <remarks></remarks>
Public MustInherit Class BaseItem

#Region "変数定義"
    ''' <summary>
    ''' Starts empty, and the setter trims every value it receives, so ScenarioName never returns
    ''' Nothing.
    ''' </summary>
    Protected _scenarioName As String = String.Empty
#End Region

#Region "プロパティ定義"

    Public Property Identity As Integer = 0
    Public Property CustlistId As Long = 0
    Public Property CustNo As Long = 0
    Public Property ScenarioId As Long = 0

    Public Property ScenarioName() As String
        Get
            Return _scenarioName
        End Get
        Set(ByVal value As String)
            ' Trim is called on the incoming value, so assigning Nothing throws instead of storing
            ' it.
            _scenarioName = value.Trim
        End Set
    End Property

    Public Property AccountNo As Long = 0
    Public Property StepNo As Long = 0
    ''' <summary>
    ''' Nothing for a DateTime is DateTime.MinValue, which marks an unset send date.
    ''' </summary>
    Public Property SendDate As DateTime = Nothing
    Public Property DivisionNo As Long = 0
    Public Property Test As Boolean = False

#End Region

End Class
