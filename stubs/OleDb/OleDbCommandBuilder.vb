' OLE DB stand-in: OleDbCommandBuilder makes its adapter's INSERT itself, from the table named in the adapter's
' SELECT and the columns of the DataTable being updated, one @pN parameter per column (the SQL Server stand-in
' sends no key information for SqlCommandBuilder to work from).
Namespace Global.System.Data.OleDb
    Public Class OleDbCommandBuilder
        Public Sub New(adapter As OleDbDataAdapter)
            adapter.Builder = Me
        End Sub

        Public Sub Dispose()
        End Sub

        Friend Function InsertCommand(query As SqlClient.SqlCommand, table As DataTable) As SqlClient.SqlCommand
            Dim command As New SqlClient.SqlCommand() With {.Connection = query.Connection}
            Dim names As New Collections.Generic.List(Of String), markers As New Collections.Generic.List(Of String)
            For Each column As DataColumn In table.Columns
                Dim marker As String = "@p" & (markers.Count + 1)
                command.Parameters.Add(New SqlClient.SqlParameter() With {.ParameterName = marker, .SourceColumn = column.ColumnName})
                names.Add("[" & column.ColumnName & "]")
                markers.Add(marker)
            Next
            Dim tableName As String = Text.RegularExpressions.Regex.Match(query.CommandText, "(?i)\bFROM\s+([^\s;]+)").Groups(1).Value
            command.CommandText = "INSERT INTO " & tableName & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", markers) & ")"
            Return command
        End Function
    End Class
End Namespace
