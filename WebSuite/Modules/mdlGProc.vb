Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports BQClassLibrary

'The WebSuite's shared procedures: session set-up at login, settings, security and data access
Partial Public Module mdlGProc

    Private ReadOnly Property Session() As SessionState.HttpSessionState
        Get
            Return HttpContext.Current.Session
        End Get
    End Property

    Private Function ff_Setting(ByVal pKey As String) As String
        Return ff_GetSettings("APPSETTINGS", pKey, Session("gs_SettingPath"))
    End Function

#Region "Data access"
    'The first column of the first row as text (an empty string when there is none); ? markers take pValues in order
    Public Function gf_ExecuteQueryScalar(ByVal pSQL As String, ByVal pConn As OleDbConnection, ByVal ParamArray pValues() As Object) As String
        Using cmdData As New OleDbCommand(pSQL, pConn)
            For Each objValue As Object In pValues
                cmdData.Parameters.AddWithValue("?", objValue)
            Next
            Dim objResult As Object = cmdData.ExecuteScalar()
            If objResult Is Nothing OrElse IsDBNull(objResult) Then Return ""
            Return objResult.ToString()
        End Using
    End Function

    'The rows from the start of a page (pages start at 0), at most pMaxRecords of them (0: no limit), or all rows,
    'in a table named "WS"; ? markers take pValues in order
    Public Function gf_GetDataTable(ByVal pConn As OleDbConnection, ByVal pSQL As String, ByVal pPage As Integer, ByVal pPageSize As Integer, ByVal pMaxRecords As Integer, ByVal pGetAll As Boolean, ByVal ParamArray pValues() As Object) As DataTable
        Dim dtblData As New DataTable("WS")
        Using cmdData As New OleDbCommand(pSQL, pConn), daData As New OleDbDataAdapter(cmdData)
            For Each objValue As Object In pValues
                cmdData.Parameters.AddWithValue("?", objValue)
            Next
            daData.Fill(dtblData)
        End Using
        If Not pGetAll Then
            Dim iFirst As Integer = pPage * pPageSize
            For iRow As Integer = dtblData.Rows.Count - 1 To 0 Step -1
                If iRow < iFirst OrElse (pMaxRecords > 0 AndAlso iRow >= iFirst + pMaxRecords) Then dtblData.Rows.RemoveAt(iRow)
            Next
            dtblData.AcceptChanges()
        End If
        Return dtblData
    End Function

    'Deletes a record by its key (a GUID or a text key); 0 when the row is gone
    Public Function gf_DeleteRecord(ByVal pID As String, ByVal pKeyType As String, ByVal pKeyField As String, ByVal pTable As String, ByVal pDataProvider As String, ByVal pConn As OleDbConnection) As Short
        Dim objKey As Object = If(pKeyType.ToUpper() = "GUID", CObj(New Guid(pID)), pID)
        Using cmdData As New OleDbCommand("DELETE FROM " & pTable & " WHERE " & pKeyField & " = ?", pConn)
            cmdData.Parameters.AddWithValue("?", objKey)
            cmdData.ExecuteNonQuery()
        End Using
        Return If(CInt(gf_ExecuteQueryScalar("SELECT COUNT(*) FROM " & pTable & " WHERE " & pKeyField & " = ?", pConn, objKey)) = 0, 0, 1)
    End Function

    'Removes the approval workflow rows of a deleted time or expense entry (all of them, or only those not yet acted on)
    Public Function gf_DeleteFromWorkFlow(ByVal pRecordID As String, ByVal pAllSteps As Boolean, ByVal pTransaction As Object, ByVal pSrvcType As BQENUMS.BQWS_SrvcTypes) As Boolean
        ff_Execute(Session("cnGlobal"), "DELETE FROM WorkFlow WHERE RecordID = ? AND SrvcType = ?" & If(pAllSteps, "", " AND ISNULL(ApprovalStatus, 0) = 0"), pRecordID, CInt(pSrvcType))
        Return True
    End Function

    'Runs a statement; ? markers take pValues in order
    Friend Function ff_Execute(ByVal pConn As OleDbConnection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Integer
        Using cmdData As New OleDbCommand(pSQL, pConn)
            For Each objValue As Object In pValues
                cmdData.Parameters.AddWithValue("?", objValue)
            Next
            Return cmdData.ExecuteNonQuery()
        End Using
    End Function
#End Region

#Region "Login"
    'Opens the connection to the datafile that the settings file names and keeps it in Session("cnGlobal")
    Public Sub gp_cnGlobal(ByVal pOpen As Boolean)
        Dim cnGlobal As New OleDbConnection("Provider=SQLOLEDB;Data Source=" & ff_Setting("ServerName") & ";Initial Catalog=" & ff_Setting("InitialCatalog") & _
                                            ";User ID=" & ff_Setting("UID") & ";Password=" & GlobalProc.BQDecrypt(ff_Setting("PWD")))
        If pOpen Then cnGlobal.Open()
        Session("cnGlobal") = cnGlobal
    End Sub

    'A web user of this product: a WebUsers row whose Misc1 starts with the product code of the settings file
    Public Function gf_IsWebUser(ByVal pUserID As String, ByRef psValidate As String) As Boolean
        Dim lsProdCode As String = GlobalProc.BQDecrypt(ff_Setting("ProdCode"))
        Dim lsMisc1 As String = gf_ExecuteQueryScalar("SELECT Misc1 FROM WebUsers WHERE EmployeeID = ?", Session("cnGlobal"), pUserID)
        If lsMisc1 = "" Then
            psValidate = "Status: Invalid User ID."
        ElseIf lsProdCode = "" OrElse Not lsMisc1.ToUpper().StartsWith(lsProdCode.ToUpper()) Then
            psValidate = "Status: " & pUserID & " is not a web user of this product."
        Else
            Return True
        End If
        Return False
    End Function

    'The web password is kept encrypted in WebUsers; a valid one opens the user's session
    Public Function gf_IsValidBQPassword(ByVal pUserID As String, ByVal pPassword As String, ByRef psValidate As String) As Boolean
        Dim lsPassword As String = gf_ExecuteQueryScalar("SELECT Password FROM WebUsers WHERE EmployeeID = ?", Session("cnGlobal"), pUserID)
        If lsPassword = "" OrElse GlobalProc.BQDecrypt(lsPassword) <> pPassword Then
            psValidate = "Status: Invalid password."
            Return False
        End If
        Session("gs_UserID") = pUserID
        Session("gs_UserPassword") = pPassword
        Return True
    End Function

    Public Sub gp_SetSecuritySessionVariables()
        Session("gb_SecurityOn") = {"1", "-1", "TRUE"}.Contains(gf_GetSettings(Session("cnGlobal"), "SECURITY_ON", "0", False, "").ToUpper())
        Session("gi_AllowProjectControl") = True
    End Sub

    'Security strings by type, per user ("1|0|1|...", an empty slot meaning allowed); "" when none is stored
    Public Function gf_GetSecuritySettings(ByVal pSecurityType As Integer, ByVal pUserID As String, ByVal pConn As OleDbConnection, ByVal pUserLevel As Boolean) As String
        Return gf_ExecuteQueryScalar("SELECT SecuritySetting FROM SecuritySettings WHERE EmployeeID = ? AND SecurityType = ?", pConn, If(pUserLevel, pUserID, ""), pSecurityType)
    End Function

    Public Sub gp_GetMainSecurity(ByVal pUserID As String)
        Session("gs_MainSecurity") = gf_GetSecuritySettings(1, pUserID, Session("cnGlobal"), True)
    End Sub

    Public Sub gp_GetStandardReportsSecurity(ByVal pUserID As String)
        Session("gs_StandardReportsSecurity") = gf_GetSecuritySettings(2, pUserID, Session("cnGlobal"), True)
    End Sub

    Public Sub gp_getOtherUserSecurity(ByVal pUserID As String)
        Session("gs_OtherUserSecurity") = gf_GetSecuritySettings(3, pUserID, Session("cnGlobal"), True)
    End Sub

    Public Function gf_GetSystemSettingUserSecurity(ByVal pUserID As String) As Boolean
        Session("gs_SystemSettingSecurity") = gf_GetSecuritySettings(4, pUserID, Session("cnGlobal"), True)
        Return True
    End Function

    'Mode of the application, record limit, closing date, folders and company name
    Public Sub gp_GetWebiSettings()
        Dim cnGlobal As OleDbConnection = Session("cnGlobal")
        Session("Mode") = ff_Setting("BQAPPMODE").ToUpper()
        Session("MaximumRecords") = CInt(gf_GetSettings(cnGlobal, "WEBI_MAXRECORDS", "1000", False, ""))
        Session("gs_ClosingDate") = CDate(gf_GetSettings(cnGlobal, "CLOSING_DATE", "1900-01-01", False, ""))
        Session("AllowNegTE") = CBool(gf_GetSettings(cnGlobal, "ALLOW_NEGATIVE_TE", "False", False, ""))
        Session("InvoicesPath") = gf_GetSettings(cnGlobal, "INVOICES_PATH", HttpRuntime.AppDomainAppPath & "Invoices", False, "")
        Session("LinkedFilePath") = gf_GetSettings(cnGlobal, "LINKED_FILES_PATH", HttpRuntime.AppDomainAppPath & "LinkedFiles", False, "")
        Session("gs_CoName") = gf_GetSettings(cnGlobal, "COMPANY_NAME", "", False, "")
    End Sub

    Public Sub gp_SetDecFormat()
        Session("Decimal_Places") = CInt(gf_GetSettings(Session("cnGlobal"), "DECIMAL_PLACES", "2", False, ""))
    End Sub

    Public Sub gp_GetCustomLabels()
        For Each lsLabel As String() In {New String() {"gs_Project_CusLabels_0", "Project"}, New String() {"gs_Employee_CusLabels_0", "Employee"}, _
                                         New String() {"EC_CustomLabel", "Expense"}, New String() {"VNDRCustonLabel", "Vendor"}, _
                                         New String() {"PurchaseOrder_CustomLabel", "Purchase Order"}, New String() {"Budget_CustomLabel", "Budget"}}
            Session(lsLabel(0)) = gf_GetSettings(Session("cnGlobal"), "LABEL_" & lsLabel(1).ToUpper().Replace(" ", ""), lsLabel(1), False, "")
        Next
    End Sub

    Public Sub gp_GetCustomActivities()
        Session("gs_Activity_CusLabels_0") = gf_GetSettings(Session("cnGlobal"), "LABEL_ACTIVITY", "Activity", False, "")
    End Sub

    'LOGON / LOGOFF rows of the user log; a failure leaves its message in Session("gsMessage")
    Public Function gf_UserLog(ByVal pUserID As String, ByVal pAction As String) As Boolean
        Try
            ff_Execute(Session("cnGlobal"), "INSERT INTO UserLog (UserID, Action, LogDate, IPAddress) VALUES (?, ?, ?, ?)", pUserID, pAction, Now, Session("gs_ClientIPAddress") & "")
            Return True
        Catch ex As Exception
            Session("gsMessage") = "Status: " & ex.Message
            Return False
        End Try
    End Function

    Public Sub WriteToEventLogFile(ByVal pUserID As String, ByVal pCategory As String, ByVal pEvent As String, ByVal pDetail As String)
        File.AppendAllText(HttpRuntime.AppDomainAppPath & "Setting\BQEventLog.txt", String.Join(vbTab, Now.ToString("s"), pUserID, pCategory, pEvent, pDetail) & vbCrLf)
    End Sub

    'The browser's language, kept for the session
    Public Sub gp_SetCultureSessions()
        Dim lsLanguages() As String = HttpContext.Current.Request.UserLanguages
        Session("gs_Culture") = If(lsLanguages Is Nothing OrElse lsLanguages.Length = 0, "en-US", lsLanguages(0).Split(";"c)(0))
    End Sub

    Public Function gs_InitializeGlobalization() As String
        Try
            Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(Session("gs_Culture"))
        Catch ex As CultureNotFoundException
        End Try
        Return Threading.Thread.CurrentThread.CurrentCulture.Name
    End Function
#End Region

#Region "Dates"
    Public ReadOnly Property gs_SecurityPermissionMessage() As String
        Get
            Return "<center><font face=Arial><b>You do not have proper permissions to access this page.<br>Please contact your System Administrator.<br>"
        End Get
    End Property

    'vbSunday (1) to vbSaturday (7) for a day name of the current culture
    Public Function gf_ConvertWeekDayToNumber(ByVal pDayName As String) As Integer
        Return Array.FindIndex(CultureInfo.CurrentCulture.DateTimeFormat.DayNames, Function(d) d.Equals(pDayName.Trim(), StringComparison.OrdinalIgnoreCase)) + 1
    End Function

    'The month may be given by its number or by its (abbreviated) name of the current culture
    Public Function gf_ConvertDateToString(ByVal pDay As Object, ByVal pMonth As Object, ByVal pYear As Object) As String
        Dim iMonth As Integer
        If IsNumeric(pMonth) Then
            iMonth = CInt(pMonth)
        Else
            With CultureInfo.CurrentCulture.DateTimeFormat
                iMonth = Math.Max(Array.IndexOf(.AbbreviatedMonthNames, pMonth), Array.IndexOf(.MonthNames, pMonth)) + 1
            End With
        End If
        Return New Date(CInt(pYear), iMonth, CInt(pDay)).ToShortDateString()
    End Function

    Public Function gf_ConvertDateToISOFormat(ByVal pDate As Date) As String
        Return pDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    Public Function MakeUSDATE(ByVal pDate As Date, ByVal pWithTime As Boolean) As String
        Return pDate.ToString(If(pWithTime, "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
    End Function

    'First and last day of a period of the viewers (TODAY, THIS WEEK, LAST WEEK, THIS MONTH, LAST MONTH, THIS YEAR,
    'LAST YEAR, ALL); weeks begin on Session("FirstDayOfWeek")
    Public Sub gp_selStaticDate(ByVal pPeriod As String, ByRef pStartDate As Date, ByRef pEndDate As Date)
        Dim dToday As Date = Date.Today
        Dim dWeekStart As Date = dToday.AddDays(-((Weekday(dToday) - CInt(If(Session("FirstDayOfWeek"), 1)) + 7) Mod 7))
        Select Case pPeriod
            Case "TODAY" : pStartDate = dToday : pEndDate = dToday
            Case "THIS WEEK" : pStartDate = dWeekStart : pEndDate = dWeekStart.AddDays(6)
            Case "LAST WEEK" : pStartDate = dWeekStart.AddDays(-7) : pEndDate = dWeekStart.AddDays(-1)
            Case "THIS MONTH" : pStartDate = New Date(dToday.Year, dToday.Month, 1) : pEndDate = pStartDate.AddMonths(1).AddDays(-1)
            Case "LAST MONTH" : pStartDate = New Date(dToday.Year, dToday.Month, 1).AddMonths(-1) : pEndDate = pStartDate.AddMonths(1).AddDays(-1)
            Case "THIS YEAR" : pStartDate = New Date(dToday.Year, 1, 1) : pEndDate = New Date(dToday.Year, 12, 31)
            Case "LAST YEAR" : pStartDate = New Date(dToday.Year - 1, 1, 1) : pEndDate = New Date(dToday.Year - 1, 12, 31)
            Case Else : pStartDate = New Date(1900, 1, 1) : pEndDate = New Date(2999, 12, 31)
        End Select
    End Sub
#End Region

#Region "Settings"
    'A setting of the Settings table, for all users or (pPerUser) for the user key; the default when none is stored
    Public Function gf_GetSettings(ByVal pConn As OleDbConnection, ByVal pKey As String, ByVal pDefault As String, ByVal pPerUser As Boolean, ByVal pUserKey As String) As String
        Dim lsValue As String = gf_ExecuteQueryScalar("SELECT SettingValue FROM Settings WHERE SettingName = ? AND ISNULL(UserKey, '') = ?", pConn, pKey, If(pPerUser, pUserKey, ""))
        Return If(lsValue = "", pDefault, lsValue)
    End Function
#End Region

End Module
