Imports System.Data.SqlClient

Public Class Activity
    ''' <summary>
    ''' Shared, so a value set here holds for every later GetActivity call in the process until it
    ''' is set again.
    ''' </summary>
    Public Shared Property isSecurityOn As Boolean
    Public Shared Property TESecurity As String = String.Empty

    Public Shared Function GetActivity(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        Dim iControlType As Integer = 0
        'Employee control on activities (type 2) when the time entry security does not skip it
        If isSecurityOn AndAlso Not gf_SkipEmployeeControl(TESecurity, "8") Then iControlType = 2
        ' Control type 2 makes gf_GetListSQL join EmployeeControl on Activity.ActivityID, so only
        ' activities assigned to pEmployeeID come back.
        Return gf_GetListSQL("SELECT ActivityID, ActivityDescription, ActivityBillable FROM Activity ", cnGlobal, "Activity.ActivityID", iControlType, pEmployeeID, pLastUpdated, pWhereClause)
    End Function
End Class
