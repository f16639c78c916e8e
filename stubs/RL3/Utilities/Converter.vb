' Stand-in for the maker's RL3 library: Converter.
' ミリ秒の時間を「1時間02分03秒」「02分03秒」「03秒」の形の文字列にする。

Namespace Utilities

    Public NotInheritable Class Converter

        Private Sub New()
        End Sub

        Public Shared Function ToUnitTime(ByVal milliseconds As Long) As String
            Dim totalSeconds As Long = Math.Max(0L, milliseconds) \ 1000
            Dim hours As Long = totalSeconds \ 3600
            Dim minutes As Long = (totalSeconds \ 60) Mod 60
            Dim seconds As Long = totalSeconds Mod 60

            If hours > 0 Then Return String.Format("{0}時間{1:00}分{2:00}秒", hours, minutes, seconds)
            If minutes > 0 Then Return String.Format("{0:00}分{1:00}秒", minutes, seconds)
            Return String.Format("{0:00}秒", seconds)
        End Function

    End Class

End Namespace
