Imports System.Data.SqlClient

Public Module GlobalProc

    'Fill a DataTable with the rows that the SQL statement returns
    Public Function gf_GetDataTableSQL(ByVal pSQL As String, ByVal cnGlobal As SqlConnection) As DataTable
        Dim dtblData As New DataTable
        Try
            Using daData As New SqlDataAdapter(pSQL, cnGlobal)
                daData.Fill(dtblData)
            End Using
            Return dtblData
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Slot 22 of the time entry ("8") or expense log ("10") security string allows to skip employee control;
    'an empty or missing slot means allowed
    Public Function gf_SkipEmployeeControl(ByVal pSecurity As String, ByVal pEntityType As String) As Boolean
        Dim arrSecurity() As String
        If pSecurity Is Nothing Then Return True
        arrSecurity = pSecurity.Trim("|"c).Split("|"c)
        If arrSecurity.Length <= 22 OrElse arrSecurity(22).Trim = "" Then Return True
        Return arrSecurity(22).Trim <> "0"
    End Function

End Module
