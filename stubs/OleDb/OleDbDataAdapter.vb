' OLE DB stand-in: OleDbDataAdapter fills and updates DataTables through a SqlDataAdapter on the connection's
' SqlConnection (or through an OleDbCommand with its ? parameters); with an OleDbCommandBuilder attached, Update inserts new rows with the builder's INSERT.
Namespace Global.System.Data.OleDb
    Public Class OleDbDataAdapter
        Implements IDisposable
        Friend ReadOnly Sql As SqlClient.SqlDataAdapter
        Friend Builder As OleDbCommandBuilder

        Private ReadOnly Command As OleDbCommand

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            Sql = New SqlClient.SqlDataAdapter(selectCommandText, selectConnection.Sql)
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Sql = New SqlClient.SqlDataAdapter()
            Command = selectCommand
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            If Command IsNot Nothing Then Sql.SelectCommand = Command.Prepared()
            Return Sql.Fill(dataTable)
        End Function

        Public Function Fill(startRecord As Integer, maxRecords As Integer, dataTable As DataTable) As Integer
            Return Sql.Fill(startRecord, maxRecords, dataTable)
        End Function

        Public Function Update(dataTable As DataTable) As Integer
            If Builder IsNot Nothing Then Sql.InsertCommand = Builder.InsertCommand(Sql.SelectCommand, dataTable)
            Return Sql.Update(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Sql.Dispose()
        End Sub
    End Class
End Namespace
