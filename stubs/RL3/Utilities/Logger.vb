' Stand-in for the maker's RL3 library: Logger.
' 時刻・レベル・メッセージ(例外があればその内容も)を1行としてLogFilePathへUTF-8で追記し、
' LogOutLevel以上のメッセージごとにLogOutputイベントを起こす。エラーメールの設定は保持するだけで、送信はしない。
Imports System.Globalization

Namespace Utilities

    Public NotInheritable Class Logger

        Public Enum LEVEL
            DEBUG = 0
            INFO = 1
            WARN = 2
            [ERROR] = 3
        End Enum

        Private Shared ReadOnly _lock As New Object

        ''' <summary>書き込み先。空なら何も書かない。</summary>
        Public Shared Property LogFilePath As String = String.Empty

        ''' <summary>これより低いレベルのメッセージは書かれず、イベントも起きない。</summary>
        Public Shared Property LogOutLevel As LEVEL = LEVEL.INFO

        ' エラーメールの設定(保持のみ)
        Public Shared Property ErrorMailSend As Boolean = False
        Public Shared Property ErrorMailsmtpHostName As String = String.Empty
        Public Shared Property ErrorMailtoAddressList As List(Of String) = New List(Of String)
        Public Shared Property ErrorMailfromAddress As String = String.Empty

        ''' <summary>書き込んだ1行(改行なし)をレベルと共に通知する。どのスレッドからも起こりうる。</summary>
        Public Shared Event LogOutput(ByVal lv As LEVEL, ByVal message As String)

        Private Sub New()
        End Sub

        Public Shared Sub DebugOut(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal data As Object = Nothing, Optional ByVal source As String = "", Optional ByVal line As Integer = 0)
            Write(LEVEL.DEBUG, message, ex, data, source, line)
        End Sub

        Public Shared Sub InfoOut(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal data As Object = Nothing, Optional ByVal source As String = "", Optional ByVal line As Integer = 0)
            Write(LEVEL.INFO, message, ex, data, source, line)
        End Sub

        Public Shared Sub WarnOut(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal data As Object = Nothing, Optional ByVal source As String = "", Optional ByVal line As Integer = 0)
            Write(LEVEL.WARN, message, ex, data, source, line)
        End Sub

        Public Shared Sub ErrorOut(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal data As Object = Nothing, Optional ByVal source As String = "", Optional ByVal line As Integer = 0)
            Write(LEVEL.ERROR, message, ex, data, source, line)
        End Sub

        Private Shared Sub Write(ByVal lv As LEVEL, ByVal message As String, ByVal ex As Exception, ByVal data As Object, ByVal source As String, ByVal line As Integer)
            If lv < LogOutLevel Then Return

            Dim text As New StringBuilder
            text.Append(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
            text.Append(" [").Append(lv.ToString()).Append("] ").Append(message)
            If data IsNot Nothing Then text.Append(" data=").Append(data.ToString())
            If Not String.IsNullOrEmpty(source) Then text.Append(" (").Append(source).Append(":").Append(line).Append(")")
            If ex IsNot Nothing Then text.Append(" ").Append(ex.ToString())
            Dim entry As String = text.ToString()

            Dim path As String = LogFilePath
            If Not String.IsNullOrEmpty(path) Then
                SyncLock _lock
                    Try
                        File.AppendAllText(path, entry & Environment.NewLine, Encoding.UTF8)
                    Catch ioex As Exception
                        ' ログが書けなくても呼び出し元の処理は止めない
                    End Try
                End SyncLock
            End If

            ' ハンドラはUIスレッドへInvokeするので、ロックの外で起こす
            RaiseEvent LogOutput(lv, entry)
        End Sub

    End Class

End Namespace
