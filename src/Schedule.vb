' Holds schedule items in a list that numbers each item as it is added, so later lookups and
' removals can use that Identity. FindKey and FindTestKey search by CustlistId or ScenarioId plus
' StepNo, split by the Test setting. ResetFlag and RemoveFlag work as a pair: the first clears
' every Flag, the second removes each item whose Flag was not set again in between.
Imports RL3.Utilities

Public Class ScheduleCollection : Inherits List(Of ScheduleItem) : Implements IDisposable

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
    Default Public Overloads Property Item(ByVal index As Integer) As ScheduleItem
        Get
            Return MyBase.Item(index)
        End Get
        Set(ByVal value As ScheduleItem)
            MyBase.Item(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Numbering happens only through this method, Add and Copy; List members reached another way,
    ''' such as Insert, base-typed calls or AddRange with an array, leave Identity as it was.
    ''' </summary>
    Public Overloads Sub AddRange(ByRef items As List(Of ScheduleItem))
        For Each item As ScheduleItem In items
            item.Identity = Me._index
            Me._index += 1
        Next
        MyBase.AddRange(items)
    End Sub

    Public Overloads Sub Add(ByRef item As ScheduleItem)
        item.Identity = Me._index
        Me._index += 1
        MyBase.Add(item)
    End Sub


    Public Overridable Function FindId(ByRef identity As Integer) As ScheduleItem
        For Each item As ScheduleItem In Me
            If item.Identity.Equals(identity) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    Public Overridable Sub RemoveId(ByRef identity As Integer)
        For i As Integer = 0 To MyBase.Count - 1 Step 1
            If Me.Item(i).Identity.Equals(identity) Then
                ' Only the first match is removed; returning at once also keeps the loop, whose
                ' bound was fixed at the start, from indexing past the shortened list.
                MyBase.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    Public Overridable Sub Copy(ByRef item As ScheduleItem)
        If item Is Nothing Then
            Return
        End If
        ' The copy gets a new Identity from Add: after five earlier adds, numbered 0 to 4, it
        ' becomes 5. Flag is carried over from the source.
        Dim newItem As New ScheduleItem
        newItem.CustlistId = item.CustlistId
        newItem.CustNo = item.CustNo
        newItem.DivisionNo = item.DivisionNo
        newItem.ScenarioId = item.ScenarioId
        newItem.ScenarioName = item.ScenarioName
        newItem.AccountNo = item.AccountNo
        newItem.StepNo = item.StepNo
        newItem.SendDate = item.SendDate
        newItem.Flag = item.Flag
        newItem.Test = item.Test
        Me.Add(newItem)
    End Sub


    Public Overridable Function FindKey(ByRef custlistId As Long, ByRef stepNo As Long) As ScheduleItem
        For Each item As ScheduleItem In Me
            If item.CustlistId.Equals(custlistId) Then
                ' Only non-test items match, and the first one found with both keys is returned.
                If item.StepNo.Equals(stepNo) AndAlso item.Test = False Then
                    Return item
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Overridable Function FindTestKey(ByRef scenarioId As Long, ByRef stepNo As Long) As ScheduleItem
        For Each item As ScheduleItem In Me
            If item.ScenarioId.Equals(scenarioId) Then
                If item.StepNo.Equals(stepNo) AndAlso item.Test = True Then
                    Return item
                End If
            End If
        Next
        Return Nothing
    End Function


    Public Overridable Sub ResetFlag()
        For Each item As ScheduleItem In Me
            item.Flag = False
        Next
    End Sub

    Public Overridable Sub RemoveFlag()
        Dim i As Integer = 0
        While i < MyBase.Count
            ' Items with Flag False are dropped. After a removal the index steps back one, or
            ' stays at 0, so the item that slid into the freed slot is examined before the scan
            ' moves on.
            If Not Me.Item(i).Flag Then
                MyBase.RemoveAt(i)
                If i > 0 Then
                    i -= 1
                Else
                    i = 0
                End If
            Else
                i += 1
            End If
        End While
    End Sub

End Class

Public Class ScheduleItem : Inherits BaseItem

    ''' <summary>
    ''' Cleared by ResetFlag; items still False when RemoveFlag runs are removed.
    ''' </summary>
    Public Property Flag As Boolean = False

End Class
