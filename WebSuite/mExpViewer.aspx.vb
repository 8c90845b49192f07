Imports Microsoft.VisualBasic

Partial Class Mobile_mExpViewer
    Inherits System.Web.UI.Page

    Private iweek As Integer = 1

    ''' <summary>
    ''' All setup runs only on the first request. Later postbacks rely on the handlers below to
    ''' reload the grid.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ''load filter dropdown value to previous user selection
            If Session("mPeriod") Is Nothing Then
                Session("mPeriod") = ddPeriod.SelectedValue
            Else
                ddPeriod.SelectedValue = Session("mPeriod")
            End If
            ' Reads the WEEK_WEEKBEGINDAY setting and stores it in session as a day number. The
            ' culture's name for Sunday, DayNames(0), is passed in with it.
            Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, ""))
            ' Response.End stops the whole request, so a user without expense-log access (set at
            ' login) never gets the entries.
            If Session("giAllowToUseEL") = False Then
                Response.Write("<center><font face=Arial><b>You do not have proper permissions to access this page.<br>Please contact your System Administrator.<br>")
                Response.End()
            End If
            ' The first load asks for page 0 with up to 1000 records and no sort, which falls back
            ' to date order.
            Call fp_GetExpenseEntries(0, 1000, "")
        End If
    End Sub

    ''' <summary>
    ''' Builds the ELDate range clause for the selected period. The start and end dates come only
    ''' from gp_selStaticDate, which fills startDate and endDate by reference from the upper-cased
    ''' period name.
    ''' </summary>
    Private Function GetDateFilter(ByVal pPeriod As String, ByVal pDate As Date, _
       Optional ByVal RptPrint As Boolean = False, _
       Optional ByRef fromDate As String = "", _
       Optional ByRef toDate As String = "") As String

        Dim startDate As Date
        Dim endDate As Date

        Call gp_selStaticDate(pPeriod.ToUpper, startDate, endDate)

        ' UCase makes the provider test case-insensitive. SQL gets quoted ISO dates, and every
        ' other provider gets Access-style #...# literals from MakeUSDATE.
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            Return "ELDate BETWEEN '" & gf_ConvertDateToISOFormat(startDate) & "' AND '" & _
                                gf_ConvertDateToISOFormat(endDate) & "'"
        Else
            Return "ELDate BETWEEN #" & MakeUSDATE(startDate, False) & "# AND #" & _
                                MakeUSDATE(endDate, False) & "#"
        End If
    End Function

    ''' <summary>
    ''' Runs two queries that share the same WHERE text: the date range, the current user and the
    ''' approval filter. The COUNT sets VirtualItemCount so the DataGrid pager knows the full total,
    ''' and the row query is then fetched through gf_GetDataTable for the given page and record
    ''' count.
    ''' </summary>
    Private Sub fp_GetExpenseEntries(ByVal iPage As Integer, ByVal iRecords As Integer, ByVal strSort As String)

        Dim strSQL As String
        Dim rsData As DataTable
        Dim dtselectedDate As Date = Date.Today
        Dim iTotalRecordCount As Integer
        Dim strDateFilter As String = GetDateFilter(ddPeriod.SelectedValue, gf_ConvertDateToString(dtselectedDate.Day, dtselectedDate.Month, dtselectedDate.Year)) ''Changed on 06/14/07

        ''get record count
        strSQL = "SELECT COUNT(*)FROM ExpenseLog "
        ' Doubling quotes in the user ID lets it sit inside a SQL string literal.
        ' fp_ApplyApprovalFilters returns either an empty string or a clause that begins with AND,
        ' so it can be appended directly.
        strSQL = strSQL & "WHERE " & strDateFilter & " AND (EmployeeID = '" & Replace(DirectCast(Session("gs_UserID"), String), "'", "''") & "')" & fp_ApplyApprovalFilters() & ";"
        iTotalRecordCount = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
        gridEL.VirtualItemCount = iTotalRecordCount

        strSQL = "SELECT ExpenseLog.ELDate,ExpenseLog.ProjectID, ExpenseLog.ExpID, ExpenseLog.ELDescription, "
        strSQL = strSQL & "ExpenseLog.ELID, ExpenseLog.ELChgAmt as ELCost, ExpenseLog.ELBillable, ExpenseLog.ELBilled, ExpenseLog.ELPosted, ExpenseLog.ELMemo "

        strSQL = strSQL & "FROM ExpenseLog "
        strSQL = strSQL & "WHERE " & strDateFilter & " AND (EmployeeID = '" & Replace(DirectCast(Session("gs_UserID"), String), "'", "''") & "') "
        strSQL = strSQL & fp_ApplyApprovalFilters()

        ' strSort must be a whole ORDER BY clause ending in a semicolon, as built by
        ' gridEL_SortCommand. An empty value sorts by date.
        If strSort.Equals(String.Empty) Then
            strSQL = strSQL & "ORDER BY ExpenseLog.ELDate;"
        Else
            strSQL = strSQL & strSort
        End If
        rsData = New DataTable
        rsData.BeginLoadData()
        rsData = gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), strSQL, iPage, iRecords, Session("MaximumRecords"), False)
        rsData.EndLoadData()

        gridEL.DataSource = Nothing
        gridEL.DataSource = rsData

        gridEL.DataBind()
        rsData = Nothing

    End Sub

    ''' <summary>
    ''' Passes the saved sort from ViewState so that paging keeps the current order. Appending an
    ''' empty string turns a missing entry into an empty string, which falls back to date order.
    ''' </summary>
    Protected Sub gridEL_PageIndexChanged( _
       ByVal source As Object, _
       ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) _
       Handles gridEL.PageIndexChanged

        gridEL.CurrentPageIndex = e.NewPageIndex
        fp_GetExpenseEntries(e.NewPageIndex, gridEL.PageSize, ViewState("SortCriteria") & "")
        gridEL.SelectedIndex = -1

    End Sub

    ''' <summary>
    ''' CommandArgument carries the entry's ELID. Delete sends Type=EXP, which selects the expense
    ''' branch in mDelete, and that page later redirects back here.
    ''' </summary>
    Protected Sub gridEL_ItemCommand( _
         ByVal source As Object, _
         ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
         Handles gridEL.ItemCommand

        Dim sArg As String = e.CommandArgument.ToString

        If e.CommandName.ToLower.Equals("edit") Then
            Response.Redirect("mAddEditEL.aspx?ELID=" & sArg, True)

        ElseIf e.CommandName.ToLower.Equals("delete") Then
            Response.Redirect("mDelete.aspx?Type=EXP&ID=" & sArg, True)
        End If
    End Sub

    ''' <summary>
    ''' The period is saved in session so the next first load restores it. Paging goes back to 0 and
    ''' the sort is cleared, so an old page index or order is not carried into the new result set.
    ''' </summary>
    Protected Sub ddPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddPeriod.SelectedIndexChanged
        Session("mPeriod") = ddPeriod.SelectedValue
        gridEL.CurrentPageIndex = 0
        ViewState("SortCriteria") = ""
        fp_GetExpenseEntries(gridEL.CurrentPageIndex, gridEL.PageSize, "")

    End Sub

    ''' <summary>
    ''' Clicking the same column twice in a row toggles the direction, tracked in session, while a
    ''' new column always starts ASC. For example, clicking ELDate twice gives "ORDER BY ELDate
    ''' ASC;" and then "ORDER BY ELDate DESC;". The clause is kept in ViewState for paging.
    ''' </summary>
    Protected Sub gridEL_SortCommand( _
        ByVal source As Object, _
        ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
        Handles gridEL.SortCommand

        Dim strSortCriteria As String
        If Session("TCSV_LastSortField") = e.SortExpression.ToString Then
            If Session("TCSV_LastSortOrder") = "ASC" Then
                strSortCriteria = e.SortExpression.ToString + " " & "DESC"
                Session("TCSV_LastSortOrder") = "DESC"
            Else
                strSortCriteria = e.SortExpression.ToString + " " & "ASC"
                Session("TCSV_LastSortOrder") = "ASC"
            End If
        Else
            strSortCriteria = e.SortExpression.ToString + " " & "ASC"
            Session("TCSV_LastSortOrder") = "ASC"
        End If

        strSortCriteria = "ORDER BY " & strSortCriteria & ";"
        ViewState("SortCriteria") = strSortCriteria


        Call fp_GetExpenseEntries(gridEL.CurrentPageIndex, gridEL.PageSize, strSortCriteria)
        ' The field is recorded after the reload, so the next click compares against this one.
        Session("TCSV_LastSortField") = e.SortExpression.ToString
        gridEL.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Refresh reuses the period handler, so it also resets to page 0 and clears the sort.
    ''' </summary>
    Protected Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        ddPeriod_SelectedIndexChanged(ddPeriod, System.EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Maps the approval dropdown to extra conditions. SUBMITTED means status 1 or 3 with ELPosted
    ''' 0. UN-SUBMITTED means status NULL or 0 with ELPosted 0. APPROVED means ELPosted -1,
    ''' UN-APPROVED means anything else, and REJECTED means status 4 with ELPosted 0. Any other
    ''' value adds nothing.
    ''' </summary>
    Private Function fp_ApplyApprovalFilters() As String

        Dim strWhereClause As String = ""
        Select Case ddApplyFilters.SelectedValue.ToUpper()
            Case "SUBMITTED"
                strWhereClause = " AND ((ExpenseLog.ApprovalStatus=1 OR ExpenseLog.ApprovalStatus = 3)  AND ExpenseLog.ELPosted=0) "
            Case "UN-SUBMITTED"
                strWhereClause = " AND (ExpenseLog.ApprovalStatus IS NULL OR ExpenseLog.ApprovalStatus = 0) AND (ExpenseLog.ELPosted = 0) "
            Case "APPROVED"
                strWhereClause = " AND (ExpenseLog.ELPosted = -1) "
            Case "UN-APPROVED"
                strWhereClause = " AND (ExpenseLog.ELPosted <> -1) "
            Case "REJECTED"
                strWhereClause = " AND (ExpenseLog.ApprovalStatus = 4) AND (ExpenseLog.ELPosted = 0) "
            Case Else
                strWhereClause = ""
        End Select
        Return strWhereClause
    End Function

    ''' <summary>
    ''' A filter change goes through the period handler, so the grid is requeried from page 0
    ''' without a sort.
    ''' </summary>
    Protected Sub ddApplyFilters_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddApplyFilters.SelectedIndexChanged

        ddPeriod_SelectedIndexChanged(ddPeriod, System.EventArgs.Empty)

    End Sub


End Class
