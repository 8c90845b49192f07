Imports System.Data.SqlClient
Imports System.IO

Public Enum EntityType
    TimeEntry = 8
    ExpenseLog = 10
End Enum

Public Module GlobalProc

    'Fill a DataTable with the rows that the SQL statement returns
    Public Function gf_GetDataTableSQL(ByVal pSQL As String, ByVal cnGlobal As SqlConnection, ByVal ParamArray pParameters() As SqlParameter) As DataTable
        Dim dtblData As New DataTable
        Try
            Using daData As New SqlDataAdapter(pSQL, cnGlobal)
                daData.SelectCommand.Parameters.AddRange(pParameters)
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

    'The rows of a list for the mobile client: the employee's own entries only, or employee control joins the employee's assigned items of that
    'control type, then the lastupdated and where-clause filters
    Friend Function gf_GetListSQL(ByVal pSQL As String, ByVal cnGlobal As SqlConnection, ByVal pKeyColumn As String, ByVal pControlType As Integer, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String, Optional ByVal pOwnEntriesOnly As Boolean = False) As DataTable
        Dim lstParams As New List(Of SqlParameter)
        If pControlType > 0 Then
            pSQL &= "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE ControlType = " & pControlType & " AND EmployeeID = @EmployeeID) EC " & _
                    "ON " & pKeyColumn & " = EC.ControlID "
        End If
        pSQL &= "WHERE (1 = 1) "
        If pOwnEntriesOnly Then
            pSQL &= "AND (EmployeeID = @EmployeeID) "
        End If
        lstParams.Add(New SqlParameter("@EmployeeID", If(pEmployeeID, "")))
        If pLastUpdated <> "" Then
            pSQL &= "AND ((LastUpdated > @LastUpdated) OR (LastUpdated IS NULL)) "
            lstParams.Add(New SqlParameter("@LastUpdated", CDate(pLastUpdated)))
        End If
        If pWhereClause <> "" Then
            pSQL &= "AND (" & pWhereClause & ")"
        End If
        Return gf_GetDataTableSQL(pSQL, cnGlobal, lstParams.ToArray())
    End Function

    'The rows from the start of a page (pages start at 0), at most pMaxRecords of them (0: no limit), or all rows
    Friend Function gf_GetPageSQL(ByVal cnGlobal As SqlConnection, ByVal pSQL As String, ByVal pPage As Integer, ByVal pPageSize As Integer, ByVal pMaxRecords As Integer, ByVal pGetAll As Boolean) As DataTable
        Dim dtblData As New DataTable
        Using daData As New SqlDataAdapter(pSQL, cnGlobal)
            If pGetAll Then
                daData.Fill(dtblData)
            Else
                daData.Fill(pPage * pPageSize, If(pMaxRecords > 0, pMaxRecords, Integer.MaxValue), dtblData)
            End If
        End Using
        Return dtblData
    End Function

    'A column of the first row of a table handed in (Employee, Project, Activity, Expense), or the default
    Friend Function gf_GetTableValue(ByVal pTable As DataTable, ByVal pColumn As String, ByVal pDefault As Object) As Object
        If pTable Is Nothing OrElse pTable.Rows.Count = 0 OrElse Not pTable.Columns.Contains(pColumn) _
           OrElse IsDBNull(pTable.Rows(0).Item(pColumn)) Then Return pDefault
        Return pTable.Rows(0).Item(pColumn)
    End Function

    'Read one key of a section of the ini settings file
    Public Function ff_GetSettings(ByVal pSection As String, ByVal pKey As String, ByVal pIniPath As String) As String
        Dim strSection As String = String.Empty
        If Not File.Exists(pIniPath) Then Return String.Empty
        For Each strLine As String In File.ReadAllLines(pIniPath)
            strLine = strLine.Trim()
            If strLine.StartsWith("[") AndAlso strLine.EndsWith("]") Then
                strSection = strLine.Substring(1, strLine.Length - 2)
            ElseIf String.Equals(strSection, pSection, StringComparison.OrdinalIgnoreCase) AndAlso strLine.Contains("=") _
                   AndAlso String.Equals(strLine.Substring(0, strLine.IndexOf("=")).Trim(), pKey, StringComparison.OrdinalIgnoreCase) Then
                Return strLine.Substring(strLine.IndexOf("=") + 1).Trim()
            End If
        Next
        Return String.Empty
    End Function

    'Values of the settings file (PWD, ProdCode) are kept encrypted
    Public Function BQDecrypt(ByVal pValue As String) As String
        If pValue = "" Then Return String.Empty
        Return Encryption.DecryptData(pValue)
    End Function

    Public Function CheckIsSecurityOn(ByVal cnGlobal As SqlConnection) As Boolean
        Dim dtblSetting As DataTable = gf_GetDataTableSQL("SELECT SettingValue FROM Settings WHERE SettingName = 'SECURITY_ON' AND (UserKey IS NULL OR UserKey = '')", cnGlobal)
        If dtblSetting.Rows.Count = 0 Then Return False
        Return {"1", "-1", "TRUE"}.Contains(dtblSetting.Rows(0).Item("SettingValue").ToString().Trim().ToUpper())
    End Function

    'Every slot allowed
    Public Function getDefaultSecuritySettings(ByVal pEntityType As EntityType) As String
        Return String.Join("|", Enumerable.Repeat("1", 24))
    End Function

    Private Function getSecuritySettings(ByVal pEmployeeID As String, ByVal pEntityType As EntityType, ByVal cnGlobal As SqlConnection) As String
        Dim dtblSecurity As DataTable = gf_GetDataTableSQL("SELECT SecuritySetting FROM SecuritySettings WHERE EmployeeID = @EmployeeID AND SecurityType = @SecurityType", cnGlobal, _
                                                           New SqlParameter("@EmployeeID", pEmployeeID), New SqlParameter("@SecurityType", CInt(pEntityType)))
        If dtblSecurity.Rows.Count = 0 OrElse dtblSecurity.Rows(0).Item("SecuritySetting").ToString().Trim() = "" Then
            Return getDefaultSecuritySettings(pEntityType)
        End If
        Return dtblSecurity.Rows(0).Item("SecuritySetting").ToString().Trim()
    End Function

    Public Function getTimeEntrySecurity(ByVal pEmployeeID As String, ByVal cnGlobal As SqlConnection) As String
        Return getSecuritySettings(pEmployeeID, EntityType.TimeEntry, cnGlobal)
    End Function

    Public Function getExpenseLogSecurity(ByVal pEmployeeID As String, ByVal cnGlobal As SqlConnection) As String
        Return getSecuritySettings(pEmployeeID, EntityType.ExpenseLog, cnGlobal)
    End Function

    'A web user of this product has a WebUsers row whose Misc1 starts with the product code
    Public Function IsWebUser(ByVal pUserID As String, ByVal pProdCode As String, ByRef pMessage As String, ByVal cnGlobal As SqlConnection) As Boolean
        Dim dtblUser As DataTable = gf_GetDataTableSQL("SELECT Misc1 FROM WebUsers WHERE EmployeeID = @EmployeeID", cnGlobal, New SqlParameter("@EmployeeID", pUserID))
        If dtblUser.Rows.Count = 0 Then
            pMessage = "Status: Invalid User ID."
            Return False
        End If
        If pProdCode = "" OrElse Not dtblUser.Rows(0).Item("Misc1").ToString().ToUpper().StartsWith(pProdCode.ToUpper()) Then
            pMessage = "Status: " & pUserID & " is not a web user of this product."
            Return False
        End If
        Return True
    End Function

    'The web password is kept encrypted in WebUsers
    Public Function IsValidBQPassword(ByVal pUserID As String, ByVal pPassword As String, ByRef pMessage As String, ByVal cnGlobal As SqlConnection) As Boolean
        Dim dtblUser As DataTable = gf_GetDataTableSQL("SELECT Password FROM WebUsers WHERE EmployeeID = @EmployeeID", cnGlobal, New SqlParameter("@EmployeeID", pUserID))
        If dtblUser.Rows.Count > 0 AndAlso BQDecrypt(dtblUser.Rows(0).Item("Password").ToString()) = pPassword Then
            Return True
        End If
        pMessage = "Status: Invalid password."
        Return False
    End Function

End Module
