Imports System.Data.OleDb

'Shared procedures of the project history, message, file upload and invoice template pages
Partial Public Module mdlGProc

    'The message a page writes when its session has expired (set by gp_DisplaySessionTimeOutMessage)
    Public gs_SessionExpireMessage As String = ""

    Public Sub gp_DisplaySessionTimeOutMessage()
        gs_SessionExpireMessage = "<center><font face=Arial><b>Your session has expired.<br>Please log in again.<br>"
    End Sub

    'All rows of a query
    Public Function gf_GetDataTable2(ByVal pConn As OleDbConnection, ByVal pSQL As String) As DataTable
        Return gf_GetDataTable(pConn, pSQL, 0, 0, 0, True)
    End Function

    'Runs a statement; the number of rows it touched, as text ("0" when none)
    Public Function gf_ExecuteQuery(ByVal pConn As OleDbConnection, ByVal pSQL As String) As String
        Return CStr(ff_Execute(pConn, pSQL))
    End Function

    'A value written as a literal of an INSERT statement: GUID, Date (US form), Number or String; NULL when empty
    Public Function gf_AppendSQLInsertString(ByVal pValue As Object, ByVal pType As String, ByVal pProvider As String) As String
        Dim lsValue As String = If(IsDBNull(pValue), "", CStr(pValue))
        If lsValue = "" Then Return "NULL"
        Dim lbJet As Boolean = UCase(pProvider) = "JET"
        Select Case UCase(pType)
            Case "GUID"
                lsValue = lsValue.Trim("{"c, "}"c)
                Return If(lbJet, "{guid {" & lsValue & "}}", "'{" & lsValue & "}'")
            Case "DATE"
                Return If(lbJet, "#" & lsValue & "#", "'" & lsValue & "'")
            Case "NUMBER"
                Return lsValue
            Case Else
                Return "'" & lsValue.Replace("'", "''") & "'"
        End Select
    End Function

End Module
