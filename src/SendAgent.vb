' Holds outgoing mail items: SendCollection numbers each added SendItem with an increasing
' Identity and finds items by that number or by CustlistId or ScenarioId plus StepNo, split by the
' Test setting. SendItem keeps up to three PC and three mobile addresses, each with an on/off
' flag, plus subjects, bodies, send results and alert data. Address and subject setters trim their
' input; ToPcAddress and ToMobileAddress join the enabled addresses, and CanPcSend and
' CanMobileSend combine those with SendTarget and the match flags to decide whether each channel
' may be sent.
Imports Dart.PowerTCP.SecureMail
Imports RL3.Utilities

Public Class SendCollection : Inherits List(Of SendItem) : Implements IDisposable

    ''' <summary>
    ''' IDisposable Support
    ''' </summary>
    ''' <remarks></remarks>
    Private disposedValue As Boolean
    ''' <summary>
    ''' Next Identity to hand out; it only grows, so numbers of removed items are not reused.
    ''' </summary>
    Protected _index As Integer = 0

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Overriding to define class specific collection
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Overloads Property Item(ByVal index As Integer) As SendItem
        Get
            Return MyBase.Item(index)
        End Get
        Set(ByVal value As SendItem)
            MyBase.Item(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Numbers the passed items in place before appending; calls that reach List's own AddRange,
    ''' Add or Insert, for example through a List(Of SendItem) reference, leave Identity as it was.
    ''' </summary>
    Public Overloads Sub AddRange(ByRef items As List(Of SendItem))
        For Each item As SendItem In items
            item.Identity = Me._index
            Me._index += 1
        Next
        MyBase.AddRange(items)
    End Sub

    Public Overloads Sub Add(ByRef item As SendItem)
        item.Identity = Me._index
        Me._index += 1
        MyBase.Add(item)
    End Sub


    ''' <summary>
    ''' Linear scan returning the first item with that Identity, or Nothing.
    ''' </summary>
    Public Overridable Function FindId(ByRef identity As Integer) As SendItem
        For Each item As SendItem In Me
            If item.Identity.Equals(identity) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    Public Overridable Sub RemoveId(ByRef identity As Integer)
        For i As Integer = 0 To MyBase.Count - 1 Step 1
            If Me.Item(i).Identity.Equals(identity) Then
                ' Only the first match is removed; returning at once keeps the fixed loop bound
                ' from running past the shortened list.
                MyBase.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    Public Overridable Function FindKey(ByRef custlistId As Long, ByRef stepNo As Long) As SendItem
        For Each item As SendItem In Me
            If item.CustlistId.Equals(custlistId) Then
                ' Non-test items only; the first with both keys wins.
                If item.StepNo.Equals(stepNo) AndAlso item.Test = False Then
                    Return item
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Overridable Function FindTestKey(ByRef scenarioId As Long, ByRef stepNo As Long) As SendItem
        For Each item As SendItem In Me
            ' Test items are keyed by ScenarioId instead of CustlistId.
            If item.ScenarioId.Equals(scenarioId) Then
                If item.StepNo.Equals(stepNo) AndAlso item.Test = True Then
                    Return item
                End If
            End If
        Next
        Return Nothing
    End Function

End Class

Public Class SendItem : Inherits BaseItem

    ''' <summary>
    ''' Nothing is the default for SendTarget and enables neither channel; Both enables PC and
    ''' mobile alike.
    ''' </summary>
    Enum EnumSendTarget
        [Nothing]
        PcOnly
        MobileOnly
        Both
    End Enum

    Public Enum EnumSendAlertLevel
        [Nothing]
        Info
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' The same numbers as EnumSendAlertLevel, as MainForm reads them from AlertLevel and ログ.種類.
    ''' </summary>
    Public Enum AlertTypes
        ''' <summary>
        ''' Info and Complete share the value 1, so converting 1 back to a name may give either one.
        ''' </summary>
        Info = 1
        Complete = 1
        Warning = 2
        Errors = 3
    End Enum

    Property SteplistId As Long = 0
    Property SerialNo As Long = 0
    Property StepId As Long = 0
    Property MailAccount As MailAccountItem = Nothing
    Protected _custName As String = String.Empty
    ''' <summary>
    ''' Each numbered address takes part in ToPcAddress only while its flag is True and the trimmed
    ''' address is not empty.
    ''' </summary>
    Property PcEmail1Flag As Boolean = False
    Protected _pcEmail1 As String = String.Empty
    Property PcEmail2Flag As Boolean = False
    Protected _pcEmail2 As String = String.Empty
    Property PcEmail3Flag As Boolean = False
    Protected _pcEmail3 As String = String.Empty
    Protected _pcSubject As String = String.Empty
    Property PcBody As String = String.Empty
    Property MobileEmail1Flag As Boolean = False
    Protected _mobileEmail1 As String = String.Empty
    Property MobileEmail2Flag As Boolean = False
    Protected _mobileEmail2 As String = String.Empty
    Property MobileEmail3Flag As Boolean = False
    Protected _mobileEmail3 As String = String.Empty
    Protected _mobileSubject As String = String.Empty
    Property MobileBody As String = String.Empty
    Property PcSendMatch As Boolean = False
    Property MobileSendMatch As Boolean = False
    Property SendTarget As EnumSendTarget = EnumSendTarget.Nothing
    ''' <summary>
    ''' AchieveDate and AlertDate start at Date.MinValue, the type's default.
    ''' </summary>
    Property AchieveDate As Date = New Date
    ''' <summary>
    ''' Each new SendItem draws fresh PC and mobile GUIDs when constructed.
    ''' </summary>
    Property PcGuid As Guid = System.Guid.NewGuid()
    Property MobileGuid As Guid = System.Guid.NewGuid()
    Property PcSendResult As Boolean = False
    Property MobileSendResult As Boolean = False
    ''' <summary>
    ''' Zero matches EnumSendAlertLevel.Nothing; 1 to 3 line up with Info, Warning and Error.
    ''' </summary>
    Property AlertLevel As Integer = 0
    Property AlertDate As Date = New Date
    Property AlertMessage As String = String.Empty

    Public Function IsPcTarget() As Boolean
        Return (Me.SendTarget = EnumSendTarget.PcOnly OrElse Me.SendTarget = EnumSendTarget.Both)
    End Function

    Public Function IsMobileTarget() As Boolean
        Return (Me.SendTarget = EnumSendTarget.MobileOnly OrElse Me.SendTarget = EnumSendTarget.Both)
    End Function

    Public Function CanPcSend() As Boolean
        ' All three must hold: PcSendMatch set, at least one enabled non-empty PC address, and
        ' SendTarget of PcOnly or Both. ToPcAddress is rebuilt on each call.
        If Not Me.PcSendMatch OrElse Me.ToPcAddress = String.Empty OrElse Not Me.IsPcTarget() Then
            Return False
        End If
        Return True
    End Function

    Public Function CanMobileSend() As Boolean
        ' Same three conditions, using the mobile match flag, addresses and target.
        If Not Me.MobileSendMatch OrElse Me.ToMobileAddress = String.Empty OrElse Not Me.IsMobileTarget() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' PC向けアドレス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PcEmail1 As String
        Get
            Return Me._pcEmail1
        End Get
        Set(ByVal Value As String)
            ' Stored trimmed, so an address of only spaces becomes empty and is skipped by
            ' ToPcAddress; assigning Nothing throws.
            Me._pcEmail1 = Value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' PC向け追加アドレス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PcEmail2 As String
        Get
            Return Me._pcEmail2
        End Get
        Set(ByVal Value As String)
            Me._pcEmail2 = Value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' PC向けアドレス(管理者)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PcEmail3 As String
        Get
            Return Me._pcEmail3
        End Get
        Set(ByVal Value As String)
            Me._pcEmail3 = Value.Trim()
        End Set
    End Property

    Public Property PcSubject As String
        Get
            Return Me._pcSubject
        End Get
        Set(ByVal Value As String)
            ' Subjects are trimmed too, unlike PcBody and MobileBody.
            Me._pcSubject = Value.Trim()
        End Set
    End Property

    Public Property MobileEmail1 As String
        Get
            Return Me._mobileEmail1
        End Get
        Set(ByVal Value As String)
            ' Trimmed like the PC addresses, so ToMobileAddress skips blank entries.
            Me._mobileEmail1 = Value.Trim()
        End Set
    End Property

    Public Property MobileEmail2 As String
        Get
            Return Me._mobileEmail2
        End Get
        Set(ByVal Value As String)
            Me._mobileEmail2 = Value.Trim()
        End Set
    End Property

    Public Property MobileEmail3 As String
        Get
            Return Me._mobileEmail3
        End Get
        Set(ByVal Value As String)
            Me._mobileEmail3 = Value.Trim()
        End Set
    End Property

    Public Property MobileSubject As String
        Get
            Return Me._mobileSubject
        End Get
        Set(ByVal Value As String)
            Me._mobileSubject = Value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' 顧客名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CustName As String
        Get
            Return Me._custName
        End Get
        Set(ByVal Value As String)
            Me._custName = Value.Trim()
        End Set
    End Property

    Public ReadOnly Property ToPcAddress As String
        Get
            ' Collects enabled addresses in slot order 1, 2, 3 and joins them with semicolons.
            ' Example: PcEmail1 "A" with flag True, PcEmail2 "B" with flag False and PcEmail3 "C"
            ' with flag True give "A;C"; with no enabled address the result is String.Empty, which
            ' makes CanPcSend False.
            Dim temp As New ArrayList
            If Not Me.PcEmail1 = String.Empty AndAlso Me.PcEmail1Flag Then
                temp.Add(Me.PcEmail1)
            End If
            If Not Me.PcEmail2 = String.Empty AndAlso Me.PcEmail2Flag Then
                temp.Add(Me.PcEmail2)
            End If
            If Not Me.PcEmail3 = String.Empty AndAlso Me.PcEmail3Flag Then
                temp.Add(Me.PcEmail3)
            End If
            If temp.Count > 1 Then
                Return String.Join(";", CType(temp.ToArray(GetType(System.String)), String()))
            ElseIf temp.Count = 1 Then
                Return temp(0).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ToMobileAddress As String
        Get
            ' Same rules as ToPcAddress over the mobile slots; an empty result makes CanMobileSend
            ' False.
            Dim temp As New ArrayList
            If Not Me.MobileEmail1 = String.Empty AndAlso Me.MobileEmail1Flag Then
                temp.Add(Me.MobileEmail1)
            End If
            If Not Me.MobileEmail2 = String.Empty AndAlso Me.MobileEmail2Flag Then
                temp.Add(Me.MobileEmail2)
            End If
            If Not Me.MobileEmail3 = String.Empty AndAlso Me.MobileEmail3Flag Then
                temp.Add(Me.MobileEmail3)
            End If
            If temp.Count > 1 Then
                Return String.Join(";", CType(temp.ToArray(GetType(System.String)), String()))
            ElseIf temp.Count = 1 Then
                Return temp(0).ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property
End Class
