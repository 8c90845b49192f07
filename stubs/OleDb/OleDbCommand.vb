' OLE DB stand-in: OleDbCommand runs its text through a SqlClient command on the connection's SqlConnection,
' the positional ? markers (outside quoted strings) becoming @p1, @p2 ... bound in the order the parameters were added.
Namespace Global.System.Data.OleDb
    Public Class OleDbCommand
        Implements IDisposable
        Public CommandText As String
        Public ReadOnly Parameters As New OleDbParameterCollection()
        Private ReadOnly Sql As SqlClient.SqlCommand

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.CommandText = commandText
            ' In this stub the connection is dereferenced at once, so a Nothing connection throws
            ' here, unlike OleDbCommand, which accepts one and fails only when run.
            Sql = New SqlClient.SqlCommand() With {.Connection = connection.Sql}
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepared().ExecuteReader())
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepared().ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Sql.Dispose()
        End Sub

        Friend Function Prepared() As SqlClient.SqlCommand
            Dim sb As New Text.StringBuilder(), quote As Char = Nothing, n As Integer = 0
            For Each c As Char In CommandText
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf c = "?"c Then
                    n += 1
                    sb.Append("@p" & n)
                    Continue For
                End If
                sb.Append(c)
            Next
            Sql.CommandText = sb.ToString()
            Sql.Parameters.Clear()
            For i As Integer = 0 To Parameters.Values.Count - 1
                Sql.Parameters.AddWithValue("@p" & (i + 1), Parameters.Values(i))
            Next
            Return Sql
        End Function
    End Class
End Namespace
