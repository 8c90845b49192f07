Imports System.Data.SqlClient

Public Class Expense
    Public Shared Property isSecurityOn As Boolean
    Public Shared Property ELSecurity As String = String.Empty

    Public Shared Function GetExpense(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        Dim iControlType As Integer = 0
        'Employee control on expenses (type 3) when the expense log security does not skip it
        If isSecurityOn AndAlso Not gf_SkipEmployeeControl(ELSecurity, "10") Then iControlType = 3
        Return gf_GetListSQL("SELECT ExpID, ExpDescription, ExpBillable FROM Expense ", cnGlobal, "Expense.ExpID", iControlType, pEmployeeID, pLastUpdated, pWhereClause)
    End Function
End Class
