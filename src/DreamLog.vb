' Appends one row to a monthly OLE DB log database, holding a timestamp, the user, an action and
' ten function arguments kept in shared properties. Callers set ApplicationPath and whichever
' FunctionArg properties they need, then call Write. Because the properties are shared, a value
' not reset stays in place and is written again on the next call. Write turns every failure into a
' False result rather than an exception.
Imports System.Globalization
Imports RL3.Utilities

Public Class dreamLog

    ''' <summary>
    ''' Concatenated directly in front of LogPath with no separator added, so it must be empty or
    ''' end with its own backslash.
    ''' </summary>
    Public Shared Property ApplicationPath As String = String.Empty

    ''' <summary>
    ''' Read from SharedParameter.UniqueName once, when the class's shared state is first set up;
    ''' later changes to UniqueName do not reach it.
    ''' </summary>
    Protected Shared Property UserName As String = SharedParameter.UniqueName
    Protected Shared Property Action As String = "ステップメール送信"
    Protected Shared Property FunctionArg01 As String = "ステップメール"
    Public Shared Property FunctionArg02 As String = String.Empty
    Public Shared Property FunctionArg03 As String = String.Empty
    Public Shared Property FunctionArg04 As String = String.Empty
    Public Shared Property FunctionArg05 As String = String.Empty
    Public Shared Property FunctionArg06 As String = String.Empty
    Public Shared Property FunctionArg07 As String = String.Empty
    Public Shared Property FunctionArg08 As String = String.Empty
    Public Shared Property FunctionArg09 As String = String.Empty
    Public Shared Property FunctionArg10 As String = String.Empty

    ''' <summary>
    ''' Returns True after one successful insert. A failure in building the path, opening the
    ''' connection or running the insert is logged and yields False; a failed open or insert is
    ''' logged twice, first by the inner catch and then by the outer one.
    ''' </summary>
    Public Shared Function Write() As Boolean

        Logger.DebugOut("[dreamLog][Write]", Nothing, Nothing, "", 0)

        With New RL3.Utilities.OleDbConnectionStringBuildHelper
            Try

                ' The invariant culture keeps the digits independent of the machine's settings:
                ' four year digits followed by two month digits replace %date%, so a new database
                ' file is used each month.
                Dim logDBname As String = DateTime.Now.ToString("yyyyMM", DateTimeFormatInfo.InvariantInfo)
                .Database = ApplicationPath + SharedParameter.LogPath + SharedParameter.DreamLogDatabase.Replace("%date%", logDBname)
                .Password = SharedParameter.DreamLogPassword
                .Build(False)

                Dim cmd As OleDb.OleDbCommand = Nothing
                Dim commandText As String = String.Empty

                Using conn As New OleDb.OleDbConnection(.ConnectionString)
                    Try
                        conn.Open()
                        cmd = conn.CreateCommand()
                        cmd.CommandType = CommandType.Text

                        commandText = "INSERT INTO LogData ([Date],[User],[Action],[Func01],[Func02],[Func03],[Func04],[Func05],[Func06],[Func07],[Func08],[Func09],[Func10]) VALUES " & _
                                " ('{0}',?,?,?,?,?,?,?,?,?,?,?,?)"
                        ' The timestamp is placed in the SQL text as a quoted literal, while the
                        ' other twelve values go in as parameters; OLE DB binds "?" placeholders
                        ' by position, so the array below must follow the column order.
                        cmd.CommandText = String.Format(commandText, DateTime.Now.ToString("yy/MM/dd HH:mm:ss", DateTimeFormatInfo.InvariantInfo))
                        For Each value As String In New String() {UserName, Action, _
                                FunctionArg01, FunctionArg02, FunctionArg03, FunctionArg04, FunctionArg05, FunctionArg06, FunctionArg07, FunctionArg08, FunctionArg09, FunctionArg10}
                            ' Substituting an empty string keeps a value on every placeholder even
                            ' when a property was set to Nothing.
                            cmd.Parameters.AddWithValue("?", If(value, String.Empty))
                        Next

                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        Logger.WarnOut("[dreamLog][Write->Catch]", ex, Nothing, "", 0)
                        ' Rethrowing hands the error to the outer catch, which logs it again and
                        ' returns False; the Finally below still disposes the command.
                        Throw ex

                    Finally
                        If cmd IsNot Nothing Then cmd.Dispose()
                    End Try
                End Using

                Return True

            Catch ex As Exception
                Logger.WarnOut("[dreamLog][Write->Catch]", ex, Nothing, "", 0)
                Return False

            Finally

            End Try

        End With

    End Function

End Class
