' Shows the signed-in user's time entries in a paged, sortable grid, filtered by a chosen period
' and an approval-state filter. On first load it restores the period from session, loads the
' user's time card permissions into session flags and then binds the grid. Each period, filter,
' refresh, paging or sort event rebuilds the SQL through fp_GetTimeEntries, which combines
' GetDateFilter, the employee ID and fp_ApplyApprovalFilters. The sort clause is kept in ViewState
' so that paging keeps the last chosen order, and the last sort field and direction are kept in
' session so that a repeated click flips the direction.
Imports System.Data.OleDb

Partial Class Mobile_mTimeViewer
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        If IsPostBack = False Then

            ' The period is kept in session so that it survives a return to this page: the first
            ' visit stores the list's default value and later visits put the stored value back
            ' before any query runs.
            If Session("mPeriod") Is Nothing Then
                Session("mPeriod") = ddPeriod.SelectedValue
            Else
                ddPeriod.SelectedValue = Session("mPeriod")
            End If
            ' Permissions are loaded before the grid is bound, so a user without time card access
            ' is stopped by Response.End before any entries are read.
            fp_GetTimeCardUserSecurity(Session("gs_UserID"))

            'Determine first weekday
            Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, ""))

            'Build and populate objects
            fp_GetTimeEntries(0, 1000, "")
        End If
    End Sub

    ''' <summary>
    ''' Asks gp_selStaticDate for the start and end of the named period, then writes a BETWEEN
    ''' clause on TEDate in the date syntax of the active provider.
    ''' </summary>
    Private Function GetDateFilter(ByVal pPeriod As String, ByVal pDate As Date, Optional ByVal RptPrint As Boolean = False, Optional ByRef fromDate As String = "", Optional ByRef toDate As String = "") As String

        'PURPOSE:       Based on supplied period return filter for TEDate field: TEDate BETWEEN start AND end
        'PARAMETERS:
        '               pPeriod - Period to be processed
        '               pDate - Date
        'RETURNS:       TEDate filter string

        Dim dStartDate As Date
        Dim dEndDate As Date

        'Select static date
        gp_selStaticDate(pPeriod.ToUpper(), dStartDate, dEndDate)

        'Determine DB type: Access or SQL
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            'SQL format
            GetDateFilter = "TEDate BETWEEN '" & gf_ConvertDateToISOFormat(dStartDate) & "' AND '" & gf_ConvertDateToISOFormat(dEndDate) & "'"
        Else
            ' Any provider other than "SQL" gets Access-style literals: US-format dates wrapped in
            ' # signs instead of quoted ISO strings.
            GetDateFilter = "TEDate BETWEEN #" & MakeUSDATE(dStartDate, False) & "# AND #" & MakeUSDATE(dEndDate, False) & "#"
        End If

    End Function


    '********************************************************************
    'DESCRIPTION:	Retrieves the user's time entries and fills a datagrid
    'INPUT:			iPage - Page to retrieve
    '				iRecords - Number of records to retrieve
    '				strSort - ORDER BY clause
    '********************************************************************
    Private Sub fp_GetTimeEntries(ByVal iPage As Integer, ByVal iRecords As Integer, ByVal strSort As String)

        Dim tblTimeEntries As DataTable
        Dim drDataRow As DataRow
        Dim strSQL As String
        Dim strDateFilter As String
        Dim iCount As Integer

        ' Today's date is turned into a string and back with CDate before being passed as the
        ' reference date for the period.
        Dim strToday As String = gf_ConvertDateToString(Date.Today.Day, Date.Today.Month, Date.Today.Year)
        strDateFilter = GetDateFilter(ddPeriod.SelectedValue, CDate(strToday))
        ' A count over the same date, employee and approval filters runs first, so the grid's
        ' VirtualItemCount matches the rows that the paged query can return.
        strSQL = "SELECT COUNT(*)" & _
                            "FROM TimeEntry " & _
                            "WHERE " & strDateFilter & " AND (EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "')" & fp_ApplyApprovalFilters() & ";"


        iCount = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
        gridTE.VirtualItemCount = iCount

        strSQL = "SELECT TimeEntry.TEDate,TimeEntry.ProjectID, TimeEntry.ActivityID, TimeEntry.TEDescription, "
        strSQL = strSQL & "TimeEntry.TEID, TimeEntry.aHours, TimeEntry.TEBill, TimeEntry.TEBillStatus, TimeEntry.TEPosted, TimeEntry.TEMemo "
        strSQL = strSQL & "FROM TimeEntry "
        ' The user ID is quoted with any single quote doubled, so a name such as O'Neil still
        ' forms a valid string literal.
        strSQL = strSQL & "WHERE " & strDateFilter & " AND (EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') "

        'Add filters
        strSQL = strSQL & fp_ApplyApprovalFilters()

        ' strSort is appended as it is, so it must already be a complete "ORDER BY ... ;" clause;
        ' an empty string falls back to date order.
        If strSort.Equals(String.Empty) Then
            strSQL = strSQL + "ORDER BY TimeEntry.TEDate;"
        Else
            strSQL = strSQL + strSort
        End If

        tblTimeEntries = New DataTable
        tblTimeEntries.BeginLoadData()
        ' gf_GetDataTable receives the page index, the page size and the session's MaximumRecords,
        ' and the table it returns replaces the one created just above.
        tblTimeEntries = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), strSQL, iPage, iRecords, Session("MaximumRecords"), False)
        tblTimeEntries.EndLoadData()
        ' The data source is cleared before the new table is assigned, so the grid binds only the
        ' fresh result.
        gridTE.DataSource = Nothing
        gridTE.DataSource = tblTimeEntries
        gridTE.DataBind()

        'Release resources
        drDataRow = Nothing
        tblTimeEntries = Nothing
    End Sub


    '********************************************************************
    'DESCRIPTION:   Process paging event on Go To Next and Prev Page
    '********************************************************************
    Protected Sub gridTE_PageIndexChanged(ByVal source As Object, _
            ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) _
            Handles gridTE.PageIndexChanged

        ' The grid's page index is set first so that the pager shows the new page, and the same
        ' index goes to the query as the page to load.
        gridTE.CurrentPageIndex = e.NewPageIndex
        ' The page keeps the order that the last sort click chose.
        fp_GetTimeEntries(e.NewPageIndex, gridTE.PageSize, ViewState("SortCriteria") & "")
        gridTE.SelectedIndex = -1

    End Sub

    '********************************************************************
    'DESCRIPTION:	Process Edit and Delete commands of the grid
    '********************************************************************
    Protected Sub gridTE_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridTE.ItemCommand
        ' CommandArgument carries the ID of the time entry on the clicked row; it is passed to the
        ' edit or delete page in the query string.
        Dim strID As String = e.CommandArgument.ToString()
        If e.CommandName.ToLower.Equals("edit") Then
            ' Passing True to Redirect ends the current response, so nothing after the redirect
            ' runs for this request.
            Response.Redirect("mAddEditTE.aspx?TEID=" & strID, True)
        ElseIf e.CommandName.ToLower.Equals("delete") Then
            Response.Redirect("mDelete.aspx?Type=TIME&ID=" & strID, True)
        End If
    End Sub

    '********************************************************************
    'DESCRIPTION:	Process period selection change
    '********************************************************************
    Protected Sub ddPeriod_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged

        Session("mPeriod") = ddPeriod.SelectedValue
        ' A new period changes the row count, so paging goes back to the first page and the saved
        ' sort is cleared before the grid is rebound.
        gridTE.CurrentPageIndex = 0
        ViewState("SortCriteria") = ""
        fp_GetTimeEntries(gridTE.CurrentPageIndex, gridTE.PageSize, "")


    End Sub

    '********************************************************************
    'DESCRIPTION:   Invokes database to retrieve a specific page and the sorted colummn
    '********************************************************************
    Protected Sub gridTE_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
            Handles gridTE.SortCommand
        Dim strSort As String
        ' Clicking the same column again flips the direction. For example, TEDate gives "ORDER BY
        ' TEDate ASC;", a second click gives DESC, and a click on ProjectID then starts again at
        ' ASC.
        If Session("TCSV_LastSortField") = e.SortExpression.ToString() Then
            If Session("TCSV_LastSortOrder") = "ASC" Then
                strSort = e.SortExpression.ToString() & " DESC"
                Session("TCSV_LastSortOrder") = "DESC"
            Else
                strSort = e.SortExpression.ToString() & " ASC"
                Session("TCSV_LastSortOrder") = "ASC"
            End If
        Else
            strSort = e.SortExpression.ToString() & " ASC"
            Session("TCSV_LastSortOrder") = "ASC"
        End If
        strSort = "ORDER BY " & strSort & ";"
        ' The clause is saved in ViewState so that later page changes reuse it.
        ViewState("SortCriteria") = strSort
        fp_GetTimeEntries(gridTE.CurrentPageIndex, gridTE.PageSize, strSort)
        ' The last sort field is recorded only after the fetch, so the comparison above always
        ' uses the previous click.
        Session("TCSV_LastSortField") = e.SortExpression.ToString()
        gridTE.SelectedIndex = -1
    End Sub

    '********************************************************************
    'DESCRIPTION:   Refresh grid
    '********************************************************************
    Protected Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click


        ' Refresh goes through the period handler, so it also returns to page one and drops any
        ' sort.
        Call ddPeriod_SelectedIndexChanged(ddPeriod, System.EventArgs.Empty)
    End Sub

    '*****************************************************************
    'DESCRIPTION:       Form filter if the Apply Filters DropDown is non null
    '*****************************************************************
    Private Function fp_ApplyApprovalFilters() As String
        Dim strFilter As String = ""

        ' Each fragment starts with " AND" so it can follow the WHERE clause directly; a value
        ' that matches none of the cases adds no condition.
        Select Case ddApplyFilters.SelectedValue.ToUpper
            Case "SUBMITTED"
                strFilter = " AND ((TimeEntry.ApprovalStatus=1 OR TimeEntry.ApprovalStatus = 3)  AND TimeEntry.TEPosted=0) "
            Case "UN-SUBMITTED"
                strFilter = " AND (TimeEntry.ApprovalStatus IS NULL OR TimeEntry.ApprovalStatus = 0) AND (TimeEntry.TEPosted = 0) "
            Case "APPROVED"
                strFilter = " AND (TimeEntry.TEPosted = -1) "
            Case "UN-APPROVED"
                strFilter = " AND (TimeEntry.TEPosted <> -1) "
            Case "REJECTED"
                strFilter = " AND (TimeEntry.ApprovalStatus = 4) AND (TimeEntry.TEPosted = 0) "
            Case Else
                strFilter = ""
        End Select

        Return strFilter
    End Function

    '********************************************************************
    'DESCRIPTION:   Get TimeCard security settings for this user
    'PARAMETERS:    UID - User id
    '********************************************************************
    Private Sub fp_GetTimeCardUserSecurity(ByVal UID As String)
        Dim intIdx As Int16
        Dim bySettingArray(23) As Byte
        Dim strSecuritySettings As String
        Dim intCol As Int16

        ' Every permission starts as granted; the code below can only take a permission away.
        Session("giAllowToUseTC") = True
        Session("giTEAllowUpdate") = True
        Session("giTEAllowDelete") = True
        Session("giTEAllowAddNew") = True
        Session("giTERUDNUrTEs") = True
        Session("giAllowToApproveTEs") = True
        Session("giAllowBN_NB") = True
        Session("giTEAllowPrint") = True
        Session("giTEAdjustDateBeyondSystemSettings") = True
        Session("gi_TEAllowBilledEdit") = True
        Session("giTEAllowMemo") = True
        Session("gi_TEShowBill_CostRates") = True
        Session("gi_TEAllowPostedEdit") = True
        Session("gi_TEAllowDescriptionEdit") = True
        Session("gi_TEAllow_RUD_EmpMNGR") = True
        Session("gi_TEAllow_OT") = True
        Session("giTEAccesTopEval") = True
        Session("gi_TEAllowApproveOwnTime") = True
        Session("gi_ShowSubmitOptionsWhenSubmittingTime") = True
        Session("giTE_SkipEmployeeControl") = True

        'Check security if user is NOT supervisor
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            Exit Sub
        End If


        'set all settings to yes
        For intCol = 0 To bySettingArray.Length - 1
            bySettingArray(intCol) = "1"
        Next

        ' The settings arrive as a pipe-separated string of flags, one per slot.
        strSecuritySettings = gf_GetSecuritySettings(BQClassLibrary.EntityType.TimeEntry, UID, Session("cnGlobal"), True)

        'Replace old delimiter with | and empty with 1
        strSecuritySettings = strSecuritySettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(strSecuritySettings, 1) = "|" Then
            ' The first and last characters are removed. For example, "|1|0|1|1|" (length 9)
            ' becomes Mid(s, 2, 7) = "1|0|1|1".
            strSecuritySettings = Mid(strSecuritySettings, 2, strSecuritySettings.Length - 2)
        End If

        'populate settings array
        For intCol = 0 To Len(Trim(strSecuritySettings)) - 1 Step 2
            ' The Try blocks absorb the exception raised when the string has more flags than the
            ' 24 slots, so the extra flags are ignored and the loop runs to its end.
            Try
                bySettingArray(intIdx) = "1"
            Catch
            End Try
            Try
                bySettingArray(intIdx) = strSecuritySettings.Substring(intCol, 1)
            Catch
            End Try
            intIdx = intIdx + 1
        Next

        ' The flags take effect only when security is switched on in session; otherwise every
        ' permission stays granted. Slots 5, 8 and 11 are not read.
        If Session("gb_SecurityOn") = True Then
            If bySettingArray(0) = 0 Then Session("giAllowToUseTC") = False
            If bySettingArray(1) = 0 Then Session("giTEAllowUpdate") = False
            If bySettingArray(2) = 0 Then Session("giTEAllowDelete") = False
            If bySettingArray(3) = 0 Then Session("giTEAllowAddNew") = False
            If bySettingArray(4) = 0 Then Session("giTERUDNUrTEs") = False
            If bySettingArray(6) = 0 Then Session("giAllowToApproveTEs") = False
            If bySettingArray(7) = 0 Then Session("giAllowBN_NB") = False
            If bySettingArray(9) = 0 Then Session("giTEAccesTopEval") = False
            If bySettingArray(10) = 0 Then Session("giTEAllowPrint") = False
            If bySettingArray(12) = 0 Then Session("giTEAdjustDateBeyondSystemSettings") = False
            If bySettingArray(13) = 0 Then Session("gi_TEAllowBilledEdit") = False
            If bySettingArray(14) = 0 Then Session("giTEAllowMemo") = False
            If bySettingArray(15) = 0 Then Session("gi_TEShowBill_CostRates") = False
            If bySettingArray(16) = 0 Then Session("gi_TEAllowPostedEdit") = False
            If bySettingArray(17) = 0 Then Session("gi_TEAllowDescriptionEdit") = False
            If bySettingArray(18) = 0 Then Session("gi_TEAllow_RUD_EmpMNGR") = False
            If bySettingArray(19) = 0 Then Session("gi_TEAllow_OT") = False
            If bySettingArray(20) = 0 Then Session("gi_ShowSubmitOptionsWhenSubmittingTime") = False
            If bySettingArray(21) = 0 Then Session("gi_TEAllowApproveOwnTime") = False
            'If license reaches limit of paid users then don't control the employee
            If gvi_NumOfPaidUsers < 5 Then
                Session("giTE_SkipEmployeeControl") = True
            Else
                Session("giTE_SkipEmployeeControl") = (bySettingArray(22) <> 0)
            End If
        End If

        ' A user denied time card use gets the permission message, and Response.End stops the rest
        ' of the page.
        If Session("giAllowToUseTC") = False Then
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If


        '//////////////////////////////////////////////////////////////////////////////
        'Setting for controlling project request level
        '//////////////////////////////////////////////////////////////////////////////
        Dim byAdminSettingArray(4) As Byte
        'set all settings to yes
        For intCol = 0 To byAdminSettingArray.Length - 1
            byAdminSettingArray(intCol) = "1"
        Next

        ' Entity type 31 is parsed the same way into a five-slot array.
        strSecuritySettings = gf_GetSecuritySettings(31, UID, Session("cnGlobal"), True)

        'Replace old delimiter with | and empty with 1
        strSecuritySettings = strSecuritySettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
        If Left(strSecuritySettings, 1) = "|" Then
            strSecuritySettings = Mid(strSecuritySettings, 2, strSecuritySettings.Length - 2)
        End If
        'populate settings array
        intIdx = 0
        For intCol = 0 To Len(Trim(strSecuritySettings)) - 1 Step 2
            Try
                byAdminSettingArray(intIdx) = "1"
            Catch
            End Try

            Try
                byAdminSettingArray(intIdx) = strSecuritySettings.Substring(intCol, 1)
            Catch
            End Try
            intIdx = intIdx + 1
        Next
        ' A 0 in either of the first two slots clears gi_AllowProjectControl; this method only
        ' ever clears that flag and never sets it to True.
        If byAdminSettingArray(0) = 0 Then Session("gi_AllowProjectControl") = False
        If byAdminSettingArray(1) = 0 Then Session("gi_AllowProjectControl") = False
    End Sub

    '*****************************************************************
    'DESCRIPTION:       Apply filters
    '*****************************************************************

    Protected Sub ddApplyFilters_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddApplyFilters.SelectedIndexChanged
        ' A filter change reuses the period handler, so the grid returns to page one with no sort
        ' and the new approval filter applied.
        Call ddPeriod_SelectedIndexChanged(ddPeriod, System.EventArgs.Empty)

    End Sub

    Dim iweek As Integer = 1

End Class
