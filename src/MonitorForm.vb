''' <summary>
''' デバッグモニター: DebugMonitor=1 の時に表示され、メインループのメッセージとログのメッセージを並べて表示します。
''' </summary>
Public Class MonitorForm

    Public Sub MainThreadMessage(ByVal message As String, ByVal addDate As Boolean)
        AddMessage(mainListBox, message, addDate)
    End Sub

    Public Sub SubThreadMessage(ByVal message As String, ByVal addDate As Boolean)
        AddMessage(subListBox, message, addDate)
    End Sub

    Protected Sub AddMessage(ByVal list As ListBox, ByVal message As String, ByVal addDate As Boolean)
        If addDate Then
            ' The stamp is joined straight onto the message with no space, and the invariant
            ' format keeps it the same on any culture.
            message = Date.Now.ToString("yyyy/MM/dd HH:mm:ss", Globalization.DateTimeFormatInfo.InvariantInfo) & message
        End If
        list.Items.Add(message)
        ' Setting TopIndex to the last index scrolls the list so the newest message stays in view.
        list.TopIndex = list.Items.Count - 1
    End Sub

End Class
