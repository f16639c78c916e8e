' Stand-in for the maker's RL3 library: OleDbDataHelper.
' Connectionに設定された(開いた)接続でSELECT文を実行し、結果をDataTableで返す。例外はそのまま呼び出し元へ。
' DataTable.Loadは元テーブルのキーやNOT NULLを制約として付け、結合で同じキーが並ぶと失敗するので、
' 列と行を制約なしで写す。
Imports System.Data.Common

Namespace Utilities

    Public NotInheritable Class OleDbDataHelper

        Public Shared Property Connection As DbConnection

        Private Sub New()
        End Sub

        Public Shared Function SelectQuery(ByVal sql As String) As DataTable
            Dim table As New DataTable
            Using cmd As DbCommand = Connection.CreateCommand()
                cmd.CommandText = sql
                Using reader As DbDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To reader.FieldCount - 1
                        ' 同じ列名が重なったら番号を付ける
                        Dim name As String = reader.GetName(i)
                        Dim unique As String = name
                        Dim n As Integer = 1
                        While table.Columns.Contains(unique)
                            unique = name & n.ToString()
                            n += 1
                        End While
                        table.Columns.Add(unique, reader.GetFieldType(i))
                    Next
                    Dim values(reader.FieldCount - 1) As Object
                    While reader.Read()
                        reader.GetValues(values)
                        table.Rows.Add(values)
                    End While
                End Using
            End Using
            table.AcceptChanges()
            Return table
        End Function

    End Class

End Namespace
