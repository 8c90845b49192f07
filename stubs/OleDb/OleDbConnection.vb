' OLE DB stand-in (Mono's System.Data.OleDb is not implemented): OleDbConnection holds a SqlClient
' connection to the SQL Server stand-in, made from the OLE DB connection string less its Provider= part.
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly Sql As SqlClient.SqlConnection

        Public Sub New(connectionString As String)
            Sql = New SqlClient.SqlConnection(Text.RegularExpressions.Regex.Replace(connectionString, "(?i)\bProvider\s*=[^;]*;?", ""))
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sql.State
            End Get
        End Property

        Public Sub Open()
            Sql.Open()
        End Sub

        Public Sub Close()
            Sql.Close()
        End Sub
    End Class
End Namespace
