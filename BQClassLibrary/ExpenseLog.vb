Imports System.Data.SqlClient

Public Class ExpenseLog
    'The employee's expense entries with their bill status
    Public Shared Function GetExpenseLog(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        ' Control type 0 skips the EmployeeControl join; the final True keeps only rows with
        ' EmployeeID = @EmployeeID, and the CASE turns a stored 'P' into Billed and anything else,
        ' NULL included, into Not Billed.
        Return gf_GetListSQL("SELECT ELID, ELDate, EmployeeID, ProjectID, ExpID, ELUnits, ELCost, ELCostAmt, ELMarkup, ELChgAmt, ELDescription, ELBillable, ELPosted," & _
                             " ELBilled = CASE WHEN ELBilled = 'P' THEN 'Billed' ELSE 'Not Billed' END FROM ExpenseLog ", _
                             cnGlobal, "ExpenseLog.ELID", 0, pEmployeeID, pLastUpdated, pWhereClause, True)
    End Function
End Class
