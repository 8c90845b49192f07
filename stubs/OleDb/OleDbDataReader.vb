' OLE DB stand-in: OleDbDataReader reads through the SqlDataReader of the SQL Server stand-in.
Namespace Global.System.Data.OleDb
    ''' <summary>
    ''' Unlike the OleDb reader, this one has no ordinal indexer or typed getters.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly Sql As SqlClient.SqlDataReader

        Friend Sub New(reader As SqlClient.SqlDataReader)
            Sql = reader
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Sql(name)
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Sql.HasRows
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Sql.IsClosed
            End Get
        End Property

        Public Function Read() As Boolean
            Return Sql.Read()
        End Function

        Public Sub Close()
            Sql.Close()
        End Sub
    End Class
End Namespace
