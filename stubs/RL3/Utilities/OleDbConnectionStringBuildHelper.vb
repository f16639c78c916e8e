' Stand-in for the maker's RL3 library: OleDbConnectionStringBuildHelper.
' DatabaseとPasswordからJet(Access)用のOLE DB接続文字列を組み立てる。
' 形式: Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<Database>;Jet OLEDB:Database Password=<Password>;Persist Security Info=<True|False>

Namespace Utilities

    Public Class OleDbConnectionStringBuildHelper

        Private _connectionString As String = String.Empty

        Public Property Database As String = String.Empty
        Public Property Password As String = String.Empty

        ''' <summary>Buildで組み立てた接続文字列。Build前は空。</summary>
        Public ReadOnly Property ConnectionString As String
            Get
                Return _connectionString
            End Get
        End Property

        Public Sub Build(Optional ByVal persistSecurityInfo As Boolean = True)
            _connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Database &
                ";Jet OLEDB:Database Password=" & Password &
                ";Persist Security Info=" & If(persistSecurityInfo, "True", "False")
        End Sub

    End Class

End Namespace
