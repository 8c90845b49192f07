Imports System.Data.OleDb
Imports WebSuite.BQENUMS

Namespace BQWS_TimeEntry
    'A time entry of the WebSuite pages
    Public Class TimeEntry
        Private _cnGlobal As OleDbConnection
        Private _dbType As BQWS_DataBaseType

        Public Sub New(ByVal cnGlobal As OleDbConnection, ByVal pDataBaseType As BQWS_DataBaseType)
            _cnGlobal = cnGlobal
            _dbType = pDataBaseType
        End Sub

        Public Property ReturnMessage As String = String.Empty

        Public Sub DeleteTimeEntry(ByVal pTEID As Object)
            Using cmdTE As New OleDbCommand("DELETE FROM TimeEntry WHERE TEID = ?", _cnGlobal)
                cmdTE.Parameters.AddWithValue("?", New Guid(pTEID.ToString()))
                ReturnMessage = If(cmdTE.ExecuteNonQuery() > 0, "Data deleted successfully.", "Time entry not found.")
            End Using
        End Sub
    End Class
End Namespace
