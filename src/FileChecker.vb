' Keeps a small shift_jis text file as a shared marker: Write stamps it with the current time, the
' Unique identifier, this instance's GUID and an optional message, one per line, and Read returns
' those lines. Arraival, Reserved and Notify judge freshness, ownership and the message from such
' an array, reading the file themselves when none is passed. CheckedOwnership chains Check, Read,
' Arraival and Reserved before Write, and Release deletes the file.
Imports System.IO
Imports System.Text
Imports RL3.Utilities

Public Class FileChecker : Implements IDisposable


        ''' <summary>
        ''' IDisposable Support
        ''' </summary>
        ''' <remarks></remarks>
        Private disposedValue As Boolean
    ''' <summary>
    ''' New per instance and written as the third line, so Reserved with chkGuid set only matches a
    ''' file this same object wrote.
    ''' </summary>
    Protected Guid As Guid
    Public Property FileName As String = String.Empty
    Public Property Unique As String = String.Empty
    Public Property ArraivalTimeSpan As Long = 60

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub New()
        Me.Guid = System.Guid.NewGuid()
    End Sub

    Public Sub New(ByVal file As String, uni As String, Optional ByVal arraival As Long = 60)
        Me.Guid = System.Guid.NewGuid()
        Me.FileName = file
        Me.Unique = uni
        Me.ArraivalTimeSpan = arraival
    End Sub

    Public Function Check() As Boolean
        Return File.Exists(Me.FileName)
    End Function

    Public Function Read() As String()
        ' FileShare.ReadWrite allows reading while another process writes; a failure to open
        ' throws here, outside the Try below.
        Using stream As New IO.FileStream(Me.FileName, IO.FileMode.Open, IO.FileAccess.Read, FileShare.ReadWrite)

            Using reader As New IO.StreamReader(stream, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim lines As String()
                Dim sync As TextReader = TextReader.Synchronized(reader)
                Dim i As Integer

                lines = Nothing
                Try
                    Do While Not reader.EndOfStream
                        ' One slot is added per line read, so the array length equals the line
                        ' count; an empty file returns Nothing, which callers treat as no marker.
                        ReDim Preserve lines(i)
                        lines(i) = sync.ReadLine()
                        i = i + 1
                    Loop
                Catch ex As Exception
                    ' Read errors are only logged; the lines already collected are still returned.
                    Logger.WarnOut("[FileChecker.Read -> Exception]", ex, Nothing, "", 0)
                Finally
                    reader.Close()
                End Try

                Return lines

            End Using

        End Using

    End Function

    Public Function Arraival(Optional ByVal buf As String() = Nothing) As Boolean
        Dim ret As Boolean = False

        If buf Is Nothing Then
            '1行目は時刻
            '2行目は識別子
            '3行目はGUID
            buf = Me.Read()
        End If

        If Not buf Is Nothing AndAlso buf.GetLength(0) >= 1 Then
            Try
                ' The first line is parsed with the current culture; an unparsable value ends in
                ' the Catch and leaves False.
                Dim fileDate As Date = CDate(buf(0))
                Dim span As TimeSpan = Date.Now() - fileDate
                ' Example: written at 10:00:00 and checked at 10:00:45 gives 45 seconds, within
                ' the default 60, so True; checked at 10:01:30 it is 90 and False. A first line
                ' later than now gives a negative span and also True.
                If span.TotalSeconds <= Me.ArraivalTimeSpan Then
                    ret = True
                End If
            Catch ex As Exception
                Logger.WarnOut("[FileChecker.Arraival -> Exception]", ex, Nothing, "", 0)
            End Try
        End If

        Return ret
    End Function

    Public Function Reserved(Optional ByVal buf As String() = Nothing, Optional ByVal chkGuid As Boolean = True) As Boolean
        Dim ret As Boolean = False

        If buf Is Nothing Then
            '1行目は時刻
            '2行目は識別子
            '3行目はGUID
            buf = Me.Read()
        End If

        If Not buf Is Nothing AndAlso buf.GetLength(0) >= 3 Then
            Try
                ' The second line must equal Unique exactly, case included; with chkGuid False any
                ' writer of the same Unique counts as the owner.
                If String.Compare(buf(1), Me.Unique) = 0 Then
                    If chkGuid Then
                        If String.Compare(buf(2), Me.Guid.ToString()) = 0 Then
                            ret = True
                        End If
                    Else
                        ret = True
                    End If
                End If
            Catch ex As Exception
                Logger.WarnOut("[FileChecker.Reserved -> Exception]", ex, Nothing, "", 0)
            End Try
        End If
        Return ret
    End Function

    Public Function Notify(Optional ByVal buf As String() = Nothing) As String
        If buf Is Nothing Then
            '1行目は時刻
            '2行目は識別子
            '3行目はGUID
            '4行目はメッセージ
            buf = Me.Read()
        End If

        Dim ret As String = String.Empty

        ' Exactly four lines are needed; Write adds the fourth only for a non-empty Notify, so a
        ' three-line marker answers String.Empty.
        If Not buf Is Nothing AndAlso buf.GetLength(0) = 4 Then
            Try
                ret = buf(3)
            Catch ex As Exception
                Logger.WarnOut("[FileChecker.Notify -> Exception]", ex, Nothing, "", 0)
            End Try
        End If

        Return ret
    End Function

    Public Function Write(Optional ByVal Notify As String = "") As Boolean
        Dim ret As Boolean = False

        ' FileMode.Create truncates an existing marker, so each Write replaces the whole content.
        Using stream As New IO.FileStream(Me.FileName, IO.FileMode.Create, IO.FileAccess.Write, FileShare.ReadWrite)

            Using writer As New IO.StreamWriter(stream, System.Text.Encoding.GetEncoding("shift_jis"))
                Dim sync As TextWriter = TextWriter.Synchronized(writer)

                Try
                    '1行目、この時刻で書き込み時間を確認
                    sync.WriteLine(Format(Now, "yyyy/MM/dd HH:mm:ss").ToString())

                    '2行目、書き込み対象の識別式
                    sync.WriteLine(Me.Unique)

                    '3行目、書き込んだGUID
                    sync.WriteLine(Me.Guid.ToString())

                    If Notify <> String.Empty Then
                        sync.WriteLine(Notify)
                    End If
                    ret = True
                Catch ex As Exception
                    Logger.WarnOut("[FileChecker.Write -> Exception]", ex, Nothing, "", 0)
                Finally
                    writer.Close()
                End Try
            End Using
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Takes the marker when it is missing, stale (not Arraival) or held under the same Unique, and
    ''' then writes it when write is set. A live marker of another Unique answers False.
    ''' </summary>
    Public Function CheckedOwnership(Optional ByVal write As Boolean = True) As Boolean
        If Me.Check() Then
            Dim buf As String() = Me.Read()
            ' One buffer feeds both checks, so both judge the same read of the file; passing False
            ' for chkGuid means the GUID line is ignored here.
            If Me.Arraival(buf) AndAlso Not Me.Reserved(buf, False) Then
                Return False
            End If
        End If
        ' With write False the caller only learns whether the marker could be taken, and the file
        ' is left untouched.
        If write Then
            Return Me.Write()
        End If
        Return True
    End Function

    Public Sub Release()
        Try
            ' Deletes the marker whoever wrote it; a failure is logged, not thrown.
            If File.Exists(Me.FileName) Then
                File.Delete(Me.FileName)
            End If

        Catch ex As Exception
            Logger.WarnOut("[FileChecker.Release -> Exception]", ex, Nothing, "", 0)

        End Try
    End Sub

End Class
