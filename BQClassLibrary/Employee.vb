Imports System.Data.SqlClient

Public Class Employee
    Public Shared Function GetEmployee(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        ' With control type 0 and no own-entries filter, every employee passing the lastupdated
        ' and where-clause filters comes back, whatever pEmployeeID is.
        Return gf_GetListSQL("SELECT EmployeeID, EmpLName, EmpFName, EmpBillRate, EmpCostRate FROM Employee ", cnGlobal, "Employee.EmployeeID", 0, pEmployeeID, pLastUpdated, pWhereClause)
    End Function
End Class
