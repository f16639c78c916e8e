' Stand-in for the maker's RL3 library: IniProfile.
' Shift_JISのiniファイルからFileName/ApplicationName(セクション)/KeyNameの値を読む。
' Windowsのプロファイル関数と同じく、ファイル・セクション・キーが無ければ既定値を返し、
' セクション名とキー名は大文字小文字を区別しない。読むたびにファイルを開き直す。

Namespace Utilities

    Public Class IniProfile
        Implements IDisposable

        Public Property FileName As String = String.Empty
        Public Property ApplicationName As String = String.Empty
        Public Property KeyName As String = String.Empty

        Public Function GetString(ByVal defaultValue As String) As String
            Dim value As String = ReadValue()
            Return If(value Is Nothing, defaultValue, value)
        End Function

        ''' <summary>先頭の符号付き10進数を読む。数字で始まらない値は0。空や無しは既定値。</summary>
        Public Function GetInteger(ByVal defaultValue As Integer) As Integer
            Dim value As String = ReadValue()
            If String.IsNullOrEmpty(value) Then Return defaultValue
            Return LeadingInteger(value)
        End Function

        ''' <summary>"true"/"false"、または整数(0以外はTrue)。空や無しは既定値。</summary>
        Public Function GetBoolean(ByVal defaultValue As Boolean) As Boolean
            Dim value As String = ReadValue()
            If String.IsNullOrEmpty(value) Then Return defaultValue
            If String.Compare(value, "true", True) = 0 Then Return True
            If String.Compare(value, "false", True) = 0 Then Return False
            Return LeadingInteger(value) <> 0
        End Function

        ''' <summary>値(前後の空白と囲みの引用符を除く)。ファイル・セクション・キーが無ければNothing。</summary>
        Private Function ReadValue() As String
            If String.IsNullOrEmpty(FileName) OrElse Not File.Exists(FileName) Then Return Nothing

            Dim inSection As Boolean = False
            For Each raw As String In File.ReadAllLines(FileName, Encoding.GetEncoding("shift_jis"))
                Dim line As String = raw.Trim()
                If line.Length = 0 OrElse line.StartsWith(";") Then Continue For

                If line.StartsWith("[") Then
                    Dim close As Integer = line.IndexOf("]"c)
                    If close < 0 Then close = line.Length
                    ' 同名のセクションが後にあっても、最初のものだけを見る
                    If inSection Then Return Nothing
                    inSection = String.Compare(line.Substring(1, close - 1).Trim(), ApplicationName, True) = 0
                    Continue For
                End If

                If Not inSection Then Continue For
                Dim eq As Integer = line.IndexOf("="c)
                If eq < 0 Then Continue For
                If String.Compare(line.Substring(0, eq).Trim(), KeyName, True) <> 0 Then Continue For

                Dim value As String = line.Substring(eq + 1).Trim()
                If value.Length >= 2 AndAlso (value(0) = """"c OrElse value(0) = "'"c) AndAlso value(value.Length - 1) = value(0) Then
                    value = value.Substring(1, value.Length - 2)
                End If
                Return value
            Next
            Return Nothing
        End Function

        Private Shared Function LeadingInteger(ByVal value As String) As Integer
            Dim i As Integer = 0
            If value.StartsWith("-") OrElse value.StartsWith("+") Then i = 1
            While i < value.Length AndAlso Char.IsDigit(value(i)) AndAlso AscW(value(i)) < 128
                i += 1
            End While
            Dim number As Integer
            Integer.TryParse(value.Substring(0, i), number)
            Return number
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' 開いたままの資源は無い
        End Sub

    End Class

End Namespace
