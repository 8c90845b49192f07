#Region "Imports"
Imports WebSuite.AJAXEngine

#End Region

''' <summary>
''' Code-behind for a mobile-style page that adds a new expense log entry or edits an existing one
''' for the logged-in user. The ELID query-string value chooses the mode. Permissions, settings and
''' the memo snapshot are kept in Session between the first load and the save postback.
''' </summary>
Public Class mAddEditEL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the list provider for the request that created it. A new page instance serves every
    ''' request, so Page_Load (first visit) and FillExpListPcData (project change) each build and
    ''' configure their own instance.
    ''' </summary>
    Private obj_GetDataTable As GetDataTables

    ''' <summary>
    ''' The labels are refreshed on every request. Everything inside the IsPostBack test runs only
    ''' on the first visit, because dropdown contents and selections then survive postbacks in view
    ''' state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        lblProect.Text = Session("gs_Project_CusLabels_0") & " ID:"
        lblExpense.Text = Session("EC_CustomLabel") & ":"

        If Not Page.IsPostBack Then

            fp_GetExpenseLogUserSecurity(Session("gs_UserID"))
            fp_GetOtherSettings()
            ' A "JET" provider selects the Access dialect and any other value selects SQL. The
            ' same test is repeated before every dialect-specific query or object in this page.
            If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                obj_GetDataTable = New GetDataTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                obj_GetDataTable = New GetDataTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
            End If
            ' An empty project ID leaves the expense list unfiltered by project on first load.
            ' FillExpListPcData later sets a real project ID when the user picks one.
            obj_GetDataTable.CurrentProjectID = String.Empty

            obj_GetDataTable.CurrentUserLoggedIn = Session("gs_UserID")
            obj_GetDataTable.EmpFilter = String.Empty
            obj_GetDataTable.FiltersONOFF = False
            obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName" 'returns the Project ID and Project Name
            ' If the MaximumRecords session key is missing, the list request is capped at 1000
            ' rows.
            If Session("MaximumRecords") IsNot Nothing Then
                obj_GetDataTable.MaximumRecords = Session("MaximumRecords")
            Else
                obj_GetDataTable.MaximumRecords = 1000
            End If

            obj_GetDataTable.ProjectControl = True
            obj_GetDataTable.SkipEmployeeControl = Session("giEL_SkipEmployeeControl")
            obj_GetDataTable.GetAllEmployeeData = False

            obj_GetDataTable.EmployeeManagerSecurity = Session("gi_ELAllow_RUD_EmpMNGR")

            Dim dtbl_Projects As DataTable = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "")
            Dim dtbl_Expense As DataTable = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "")

            Dim isSub As Object

            ' A blank row is inserted at index 0, so the bound list opens with nothing chosen.
            ' DataTextField and DataValueField both use the ID column, so each item's value equals
            ' its displayed "id |. name" text.
            If Not dtbl_Projects Is Nothing Then
                Dim NewRow1 As DataRow = dtbl_Projects.NewRow
                NewRow1(0) = ""
                dtbl_Projects.Rows.InsertAt(NewRow1, 0)
                ddProjID.DataSource = dtbl_Projects
                ddProjID.DataTextField = "ID"
                ddProjID.DataValueField = "ID"
                ddProjID.DataBind()
            End If

            ' Same binding pattern as the project list. The leading blank row makes an empty
            ' selection the default.
            If Not dtbl_Expense Is Nothing Then
                Dim NewRow As DataRow = dtbl_Expense.NewRow
                NewRow(0) = ""
                dtbl_Expense.Rows.InsertAt(NewRow, 0)
                ddExpID.DataSource = dtbl_Expense
                ddExpID.DataTextField = "ID"
                ddExpID.DataValueField = "ID"
                ddExpID.DataBind()
            End If

            ' With item text "E1 |. Travel |. B |. 10 |. 5 |. R", splitting on single spaces puts
            ' "B" at index 4 and the markup "5" at index 8. These positions hold only while the ID
            ' and description are single words.
            If ddExpID.Text <> "" Then
                If ddExpID.SelectedItem.Text.Split(" ")(4) = "B" Then chkBillable.Checked = True Else chkBillable.Checked = False
                txtMU.Text = ddExpID.SelectedItem.Text.Split(" ")(8)
            End If

            ' The user's isSub flag is read as a scalar. "-1" (the Access-style true value) checks
            ' chkSub, and saveExpenseLog later writes the flag back as "-1" or "0".
            isSub = mdlGProc.gf_ExecuteQueryScalar("SELECT isSub FROM Employee WHERE EmployeeID='" & ff_QuoteSql(Session("gs_UserID")) & "';", _
                                                    CType(Session("cnGlobal"), OleDb.OleDbConnection))
            If isSub.ToString = "-1" Then chkSub.Checked = True Else chkSub.Checked = False

            'function that loops through and adds the days to a dropdown
            AddDays(31)
            'function that adds the years to a dropdown
            Addyears()


            ' This works only because Addyears already ran. A DropDownList throws when
            ' SelectedValue names an item that is not in its list, and Addyears always includes
            ' the current year.
            ddYear.SelectedValue = Date.Now.Year.ToString

            mdlGProc.gp_SetDDmonthDDdayLocation(ddMonth, ddDay)
            ' AbbreviatedMonthNames always has 13 entries, the last one empty for calendars with a
            ' thirteenth month. Removing index 12 leaves twelve names, so index = month number -
            ' 1.
            Dim MyMonth As New List(Of String)(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames)
            MyMonth.RemoveAt(12)

            ddMonth.DataSource = MyMonth
            ddMonth.DataBind()


            ' No ELID key in the query string means add mode with today's date. Any ELID key, even
            ' an empty one, means edit mode. FillControls then returns early if the value is empty
            ' or not a GUID.
            If Request.QueryString.Get("ELID") Is Nothing Then
                lblTitle.Text = "Add Expense Log"
                ddDay.SelectedValue = Date.Today.Day
                ' The month list holds names, not numbers, so the month is chosen by index. For
                ' example, month 3 becomes index 2, the third abbreviated name.
                ddMonth.SelectedIndex = Date.Today.Month - 1
                ddYear.SelectedValue = Date.Today.Year
                fp_SetSecurity()
            Else
                lblTitle.Text = "Update Expense Log"
                FillControls()
            End If
            Page.Title = lblTitle.Text
        End If
    End Sub


    ''' <summary>
    ''' Loads the entry named by the ELID query string and copies its date, project, expense,
    ''' amounts, memo and flags into the controls. It returns silently, leaving add-mode defaults,
    ''' when the ID is missing, not a GUID or not found.
    ''' </summary>
    Protected Sub FillControls()

        Dim strELID As String

        strELID = Request.QueryString.Get("ELID")


        If strELID = String.Empty Then
            Exit Sub
        End If

        Dim guidELID As Guid
        ' Only a string that parses as a GUID goes on to be placed between braces in the WHERE
        ' clauses below.
        If Not Guid.TryParse(strELID, guidELID) Then
            Exit Sub
        End If

        Dim dtblExpense As DataTable
        Dim dateEmpDate As DateTime
        Dim rtnString As String


        Dim SQLString As String = String.Empty
        Dim sEmpID As String = String.Empty
        Dim sProjID As String = String.Empty

        dtblExpense = New DataTable

        ' Access needs a {guid {...}} literal to compare the GUID column. The SQL branch compares
        ' against the braced GUID as a quoted string.
        If UCase(Session("gs_DataProvider")) = "JET" Then
            SQLString = "SELECT Project.ProjectName, ELID, ELDate,ELMarkup,ELMemo,Reimbursable, ExpenseLog.ProjectID, ExpenseLog.EmployeeID, ExpID, ELUnits, ELCost, ELDescription, ELChgAmt, ELBillable, ELPosted, ELBilled, ELMemoFlag " _
                & "FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " _
                & "WHERE ExpenseLog.ELID={guid {" & strELID & "}};"
            dtblExpense = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), SQLString, 0, 10, Session("MaximumRecords"), False)
        Else
            SQLString = "SELECT Project.ProjectName, ELID, ELDate,ELMarkup,ELMemo,Reimbursable, ExpenseLog.ProjectID, ExpenseLog.EmployeeID, ExpID, ELUnits, ELCost, ELDescription, ELChgAmt, ELBillable, ELPosted, ELBilled, ELMemoFlag " _
                & "FROM ExpenseLog INNER JOIN Project ON ExpenseLog.ProjectID = Project.ProjectID " _
                & "WHERE ExpenseLog.ELID='{" & strELID & "}';"
            dtblExpense = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), SQLString, 0, 10, Session("MaximumRecords"), False)
        End If
        ' An empty result leaves the controls as Page_Load set them.
        If dtblExpense.Rows.Count = 0 Then
            Exit Sub
        End If


        dateEmpDate = CDate(dtblExpense.Rows(0).Item("ELDate"))

        ' The month dropdown holds month names, so the stored month number is converted to a name
        ' before it is selected.
        ddMonth.SelectedValue = mdlGProc.gf_ConvertMonthNumberToName((dateEmpDate.Month.ToString))
        ddDay.SelectedValue = dateEmpDate.Day
        ddYear.SelectedValue = dateEmpDate.Year

        'populate project combobox and project name textbox
        sProjID = CType(dtblExpense.Rows(0).Item("ProjectID"), String)

        ' The query rebuilds the "id |. name" text that the project dropdown uses as each item's
        ' value, so that SelectedValue can find the matching item.
        SQLString = "SELECT ProjectID + ' |. ' + ProjectName AS ID FROM Project WHERE ProjectID='" & ff_QuoteSql(sProjID) & "';"
        rtnString = mdlGProc.gf_ExecuteQueryScalar(SQLString, CType(Session("cnGlobal"), OleDb.OleDbConnection))
        ddProjID.SelectedValue = rtnString

        SQLString = "SELECT ProjectName FROM Project WHERE ProjectID='" & ff_QuoteSql(sProjID) & "';"
        rtnString = mdlGProc.gf_ExecuteQueryScalar(SQLString, CType(Session("cnGlobal"), OleDb.OleDbConnection))
        lblProjectName.Text = rtnString


        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            SQLString = "SELECT [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] &' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense " _
           & " WHERE ExpID='" & ff_QuoteSql(dtblExpense.Rows(0).Item("ExpID")) & "';"
        Else
            SQLString = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE ExpID='" + ff_QuoteSql(dtblExpense.Rows(0).Item("ExpID")) + "';"
        End If

        rtnString = mdlGProc.gf_ExecuteQueryScalar(SQLString, CType(Session("cnGlobal"), OleDb.OleDbConnection))

        ddExpID.SelectedValue = rtnString
        ' The stored entry values replace whatever the expense-list defaults put into these boxes.
        txtELDescription.Text = CType(dtblExpense.Rows(0).Item("ELDescription"), String)

        txtUnits.Text = CType(dtblExpense.Rows(0).Item("ELUnits"), String)
        txtCost.Text = CType(dtblExpense.Rows(0).Item("ELCost"), String)
        txtMU.Text = CType(dtblExpense.Rows(0).Item("ELMarkup"), String)
        txtchgAmt.Text = CType(dtblExpense.Rows(0).Item("ELChgAmt"), String)


        ' Concatenating "" turns a DBNull memo into an empty string before the conversion call and
        ' the comparison below.
        Dim strMemo As String = CType(dtblExpense.Rows(0).Item("ELMemo") & "", String)

        If strMemo <> "" Then
            ' Non-empty memos pass through mdlGProc.CRTF2Text before display. An empty memo skips
            ' the call.
            strMemo = mdlGProc.CRTF2Text(strMemo)
        End If


        Session("orgMemo") = strMemo

        txtELMemo.Text = strMemo

        ' Each flag is copied only when the column is not DBNull. A null column keeps the
        ' checkbox's current state.
        If Not IsDBNull(dtblExpense.Rows(0).Item("ELBillable")) Then
            chkBillable.Checked = CType(dtblExpense.Rows(0).Item("ELBillable"), Boolean)
        End If
        If Not IsDBNull(dtblExpense.Rows(0).Item("ELPosted")) Then
            chkApproved.Checked = CType(dtblExpense.Rows(0).Item("ELPosted"), Boolean)
        End If
        If Not IsDBNull(dtblExpense.Rows(0).Item("Reimbursable")) Then
            chkReimb.Checked = CType(dtblExpense.Rows(0).Item("Reimbursable"), Boolean)
        End If

        ' Security is applied after the stored values are loaded, so permissions decide which of
        ' the loaded controls stay editable.
        fp_SetSecurity()

        ' The stored billable value is reapplied after fp_SetSecurity has set the checkbox's
        ' enabled state.
        If Not IsDBNull(dtblExpense.Rows(0).Item("ELBillable")) Then
            chkBillable.Checked = CType(dtblExpense.Rows(0).Item("ELBillable"), Boolean)
        End If

        dtblExpense.Dispose()

    End Sub


    ''' <summary>
    ''' Grants every expense-log permission by default, then, only when security is on, clears
    ''' permissions from a per-user setting string. It writes the results to Session keys that the
    ''' rest of the page reads, and it sets a few control states directly. Any user ID equal to
    ''' SUPERVISOR, in any case, keeps the defaults.
    ''' </summary>
    Private Function fp_GetExpenseLogUserSecurity(ByVal UID As String) As Boolean
        '********************************************************************************************
        'Procedure:     fp_GetExpenseLogUserSecurity(ByVal UID As String)
        'Purpose:       Get user security setup
        '*********************************************************************************************

        Session("giAllowToUseEL") = True
        Session("giELAllowUpdate") = True
        Session("giELAllowDelete") = True
        Session("giELReadAllEmpData") = True
        Session("giELAccesTopEval") = True
        Session("giELAllowPrint") = True
        Session("giELAccesBillCol") = True
        Session("giELAllowRemb") = True
        Session("giELAllowMarkPaid") = True
        Session("giELAllowPost") = True
        Session("giELAllowMemo") = True
        Session("gi_ELAllowBilledEdit") = True
        Session("gi_ELAllowPostedEdit") = True
        Session("giELAllowAddNew") = True
        'Adjust Date Beyond System Date
        Session("giELAllowAdjustDate") = False
        ' Unlike most permissions, posting while the employee is a manager and adjusting dates
        ' start out false. Slots 5 and 13 can set them either way.
        Session("giELPostWhenEmpIsMgr") = False
        Session("gi_ELAllowDescriptionEdit") = True
        Session("gi_ELAllow_RUD_EmpMNGR") = True

        Session("gi_ELShowSubmitoptionswhensubmitingExpense") = True
        Session("gi_ELAllowApproveMyExpenseEntries") = True


        'SET DEFUALT OF THE BELOW BUTTONS TO VISIBLE, NOW SECURITY CAN GO IN AND HIDE THE BUTTON NOT LIKE BEFORE
        'WHEN THE BUTTON WAS HIDDEN BY DEFUALT AND  SEC COULD ONLY HIDE THE BUTTONS WHOS ACCESS WAS RESTRICTED.
        Session("gi_ELShowMarkup") = True
        Session("gi_ELShowChargeAmount") = True
        Session("gi_ELShowCostAmount") = True
        Session("gi_ELShowCost") = True
        ' The default is true. It is replaced below only when security is on.
        Session("giEL_SkipEmployeeControl") = True

        ' The test is case-insensitive because of ToUpper. A matching user skips the whole
        ' settings lookup and keeps every default set above.
        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            'SuperVISOR usually does not have security so we
            'kinda made him a Developer so there is not error thrown
            'we cannot create his security table entry as it violates the primary key constraint
        Else
            Dim iColumn As Integer
            Dim sSecuritySetting As String
            Dim iLoopCounter As Int16
            ' A Byte array declared with 27 has 28 slots, indexed 0 to 27. Each slot maps to one
            ' permission read below.
            Dim arrCurrentSecurityLevel(27) As Byte
            Dim sSecurityWords As Int16 = 0

            'fill current security array with ones
            For iColumn = 0 To arrCurrentSecurityLevel.Length - 1 Step 1
                ' Every slot starts at 1, meaning allowed, so a setting string that is shorter
                ' than 28 entries leaves the remaining permissions granted.
                arrCurrentSecurityLevel(iColumn) = "1"
            Next iColumn

            'Get security settings for user
            sSecuritySetting = mdlGProc.gf_GetSecuritySettings(BQClassLibrary.EntityType.ExpenseLog, UID, CType(Session("cnGlobal"), OleDb.OleDbConnection), True)

            'replace all empty settings with 1
            sSecuritySetting = sSecuritySetting.Replace("||", "|1|")
            ' One Replace pass cannot fill adjacent gaps, because matches do not overlap. "0|||1"
            ' becomes "0|1||1" after one pass and "0|1|1|1" after the second. Three passes cover
            ' up to five empty fields in a row.
            sSecuritySetting = sSecuritySetting.Replace("||", "|1|")
            sSecuritySetting = sSecuritySetting.Replace("||", "|1|")

            'loop through and populate security array
            For iLoopCounter = 0 To Len(Trim(sSecuritySetting)) - 1 Step 2
                ' Reading every second character assumes single-digit fields separated by one "|".
                ' For example, "1|0|1" puts 1, 0, 1 into slots 0, 1, 2.
                Try
                    'set into current security level array
                    arrCurrentSecurityLevel(sSecurityWords) = "1"
                Catch ex As Exception
                End Try
                ' A character that CByte cannot convert leaves the slot at 1. An index past 27
                ' throws in both Try blocks, and the exception is swallowed, so extra fields are
                ' ignored.
                Try
                    'set into current security level array
                    arrCurrentSecurityLevel(sSecurityWords) = CByte(sSecuritySetting.Substring(iLoopCounter, 1))
                Catch ex As Exception
                End Try
                ' The counter advances once per field, not per character, so it stays aligned with
                ' the array slot.
                sSecurityWords += 1
            Next iLoopCounter


            'Update Security session variables if security on.
            If Session("gb_SecurityOn") = True Then
                ' Each test only clears a default. A slot value of 1, or any nonzero digit, leaves
                ' the permission granted.
                If arrCurrentSecurityLevel(0) = 0 Then Session("giAllowToUseEL") = False
                'The Update Existing Expense is disabled if Sessionsn_ELAllowUpdate is false
                If arrCurrentSecurityLevel(1) = 0 Then Session("giELAllowUpdate") = False
                'The Delete Expense is disabled if Sessionsn_ELAllowUpdate is false
                If arrCurrentSecurityLevel(2) = 0 Then Session("giELAllowDelete") = False
                'The Add New Expense is disabled if Sessionsn_ELAllowAddNew is false
                If arrCurrentSecurityLevel(3) = 0 Then Session("giELAllowAddNew") = False
                'Read all employee data
                If arrCurrentSecurityLevel(4) = 0 Then Session("giELReadAllEmpData") = False
                'Allow to Post When Employee Is Manager
                If arrCurrentSecurityLevel(5) = 0 Then Session("giELPostWhenEmpIsMgr") = False Else Session("giELPostWhenEmpIsMgr") = True
                'The Works Posted column will be disabled if Sessionsn_ELAllowPost is false
                If arrCurrentSecurityLevel(6) = 0 Then Session("giELAllowPost") = False
                'The Works Billed column will be disabled if Sessionsn_ELAccesBillCol is false
                If arrCurrentSecurityLevel(7) = 0 Then Session("giELAccesBillCol") = False

                'The Reimb. column will be disabled if Sessionsn_ELAllowRemb is false
                If arrCurrentSecurityLevel(9) = 0 Then Session("giELAllowRemb") = False
                ' Slot 10 controls the mark-paid permission, slot 16 the memo permission and slot
                ' 17 printing.
                If arrCurrentSecurityLevel(10) = 0 Then Session("giELAllowMarkPaid") = False
                'User can see the estimates.
                If arrCurrentSecurityLevel(12) = 0 Then Session("giELAccesTopEval") = False
                'Allow to Adjust Date 
                If arrCurrentSecurityLevel(13) = 0 Then Session("giELAllowAdjustDate") = False Else Session("giELAllowAdjustDate") = True
                'Update Billed Entries Security
                If arrCurrentSecurityLevel(14) = 0 Then Session("gi_ELAllowBilledEdit") = False
                'Update Posted Entries Security
                If arrCurrentSecurityLevel(15) = 0 Then Session("gi_ELAllowPostedEdit") = False

                If arrCurrentSecurityLevel(16) = 0 Then Session("giELAllowMemo") = False
                If arrCurrentSecurityLevel(17) = 0 Then Session("giELAllowPrint") = False

                'Allow to Update/Edit the Description from Screen 
                If arrCurrentSecurityLevel(18) = 0 Then Session("gi_ELAllowDescriptionEdit") = False

                'Allow Manager of date_entered    
                If arrCurrentSecurityLevel(19) = 0 Then Session("gi_ELAllow_RUD_EmpMNGR") = False

                'Show Submit options when submiting Expense    
                If arrCurrentSecurityLevel(20) = 0 Then Session("gi_ELShowSubmitoptionswhensubmitingExpense") = False
                'Allow to approve my own Expense Entries when submitting     
                If arrCurrentSecurityLevel(21) = 0 Then Session("gi_ELAllowApproveMyExpenseEntries") = False

                'these are opposites because TimeLock lets you lock what you want to hide this gives you the ability 
                'to unlock what you want to show.
                'These do not belong in the NON Admin category as they are just show the button settings 
                'not setting security to the project. The security settings shoudl only contain
                'view restriction that are applied to the project/user that override these settings. 
                'So these will show all the fields as per settings not per user.
                If arrCurrentSecurityLevel(24) = 1 Then Session("gi_ELShowMarkup") = True Else Session("gi_ELShowMarkup") = False
                ' These visibility flags are assigned both ways from their slots, so with security
                ' on they depend only on the setting string and not on the defaults above.
                If arrCurrentSecurityLevel(25) = 1 Then Session("gi_ELShowChargeAmount") = True Else Session("gi_ELShowChargeAmount") = False
                If arrCurrentSecurityLevel(26) = 1 Then Session("gi_ELShowCostAmount") = True Else Session("gi_ELShowCostAmount") = False
                If arrCurrentSecurityLevel(27) = 1 Then Session("gi_ELShowCost") = True Else Session("gi_ELShowCost") = False
                If TimeLockRegLic.gvi_NumOfPaidUsers < 5 Then 'Has to be <5 since Admin is 5 and sup would not be counted here.
                    Session("giEL_SkipEmployeeControl") = True
                Else
                    ' Slot 22 decides employee control only at or above the paid-user count. A 0
                    ' gives False, and any other digit gives True.
                    Session("giEL_SkipEmployeeControl") = CBool(arrCurrentSecurityLevel(22))
                End If
                ' Response.End stops the request here, so the rest of Page_Load never runs for a
                ' user without slot 0.
                If Session("giAllowToUseEL") = False Then
                    Response.Write("You do not have permission to access this page. Please contact your System Administrator.")
                    Response.End()
                End If

                ' Visibility and enabled state are set here and again in fp_SetSecurity, which
                ' runs later in Page_Load and FillControls and has the final say.
                If Session("gi_ELShowCost") = False Then
                    txtCost.Visible = False
                Else
                    txtCost.Visible = True
                End If

                If Session("gi_ELShowMarkup") = False Then
                    txtMU.Visible = False
                Else
                    txtMU.Visible = True
                End If

                If Session("gi_ELShowCostAmount") = False Then
                    txtchgAmt.Visible = False
                Else
                    txtchgAmt.Visible = True
                End If

                If Session("giELAccesBillCol") = False Then
                    chkBillable.Enabled = False
                Else
                    chkBillable.Enabled = True
                End If

                If Session("giELAllowRemb") = False Then
                    chkReimb.Enabled = False
                Else
                    chkReimb.Enabled = True
                End If

            End If

        End If
    End Function


    ''' <summary>
    ''' Loads sort fields, display flags, date-range limits and the week start into Session. It also
    ''' sets the approval checkbox and wires the client-side input handlers. Page_Load calls it
    ''' after security is loaded.
    ''' </summary>
    Private Sub fp_GetOtherSettings()

        ' With Resume Next, any failing lookup or conversion is skipped silently. The affected
        ' Session key keeps its earlier value and the method runs on to the handler wiring at the
        ' end.
        On Error Resume Next
        Dim strSettings As String
        Dim arrSettings() As String
        Dim strSettingsFromTimeCardTable As String
        Dim strUpperCaseUserID As String = UCase(Session("gs_UserID"))

        ' The grid sort setting is read under a key made of "EL" plus the upper-cased user ID,
        ' while the other per-user settings use the bare user ID. The default field is ELDate.
        strSettingsFromTimeCardTable = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EL_GRID_SORTFLD", "ELDate", True, "EL" & strUpperCaseUserID)
        ' The ORDER BY clause is kept ready to append, ending with a trailing space.
        Session("EL_OrderByEL") = "ORDER BY " & strSettingsFromTimeCardTable & " "

        Session("EL_EmployeeListSortField") = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EL_EMP_SORTFLD", "EmployeeID", True, strUpperCaseUserID)
        Session("EL_ProjectListSortField") = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EL_PROJ_SORTFLD", "ProjectID", True, strUpperCaseUserID)
        Session("EL_ExpenseListSortField") = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EXPENSE_SORTFLD", "ExpID", True, strUpperCaseUserID)
        Session("ShowVendors") = CBool(mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "SHOW_VENDORS", "True", True, strUpperCaseUserID))
        Session("RBAddNewModeEE") = CBool(mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "RETURN_NEW_MODE_EE", "False", True, strUpperCaseUserID))
        ' Auto-approval needs both the application setting and the post permission loaded earlier,
        ' and the approval checkbox stays enabled only then. fp_SetSecurity may change its enabled
        ' state again later.
        If TimeLockRegLic.ff_GetSettings("APPSETTINGS", "AutoApproveExpE", Session("gs_SettingPath")) = True And Session("giELAllowPost") = True Then
            chkApproved.Enabled = True
            Session("AutoApproveExpE") = True
        Else
            chkApproved.Enabled = False
            Session("AutoApproveExpE") = False
        End If


        strSettings = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "EL_DisplaySettings", "0", True, strUpperCaseUserID)

        arrSettings = Split(strSettings, ",")

        ' These two day limits, defaulting to "365" each, are the past and future windows checked
        ' in saveExpenseLog and updateExpenseLog when date adjustment is not allowed.
        Session("DATE_ENT_OLDER_EXP") = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMEXPLOG_ELDATELIMIT", "365", False, "")   'DATE_ENT_OLDER is set under Admin Tools.
        Session("DATE_ENT_GREATER_EXP") = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMEXPLOG_ELDATELIMITFORWARD", "365", False, "") 'DATE_ENT_GREATER_EXP is set under Admin Tools.

        ' The default week-start value is the current culture's first day name. It is converted to
        ' a number before storage.
        Session("FirstDayOfWeek") = mdlGProc.gf_ConvertWeekDayToNumber(mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "WEEK_WEEKBEGINDAY", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, ""))
        ' NumericOnly is attached to keypress so the browser can filter keys in the units and cost
        ' boxes. Server code still converts the text at save time.
        txtUnits.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        txtCost.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")

        Dim strOnChangeDayMonthSetup As String
        ' All three date dropdowns call the same client function with the three control IDs, so a
        ' change to any part revalidates the whole date.
        strOnChangeDayMonthSetup = "javascript:validateDates2('ddDay','ddMonth','ddYear')"
        ddDay.Attributes.Add("onchange", strOnChangeDayMonthSetup)
        ddMonth.Attributes.Add("onchange", strOnChangeDayMonthSetup)
        ddYear.Attributes.Add("onchange", strOnChangeDayMonthSetup)
    End Sub

    ''' <summary>
    ''' Applies the session permissions to the edit controls. With security off it only enables the
    ''' approval checkbox, leaving every other control as it was.
    ''' </summary>
    Private Sub fp_SetSecurity()

        If Session("gb_SecurityOn") = True Then

            If Session("giELAllowPost") = False Then
                chkApproved.Enabled = False
            Else
                chkApproved.Enabled = True
            End If
            If Session("giELAccesBillCol") = False Then
                chkBillable.Enabled = False
            Else
                chkBillable.Enabled = True
            End If
            If Session("giELAllowMemo") = False Then
                txtELMemo.Enabled = False
            Else
                txtELMemo.Enabled = True
            End If
            If Session("giELAllowRemb") = False Then
                chkReimb.Enabled = False
            Else
                chkReimb.Enabled = True
            End If

            If Session("gi_ELAllowDescriptionEdit") = False Then
                txtELDescription.ReadOnly = True
            Else
                txtELDescription.ReadOnly = False
            End If

            ' Cost and amount are hidden with Visible, so they are not rendered at all.
            txtCost.Visible = Session("gi_ELShowCost")
            lblCost.Visible = Session("gi_ELShowCost")
            ' Markup is hidden with a CSS display style instead, so the textbox is still rendered
            ' and its text still reaches fp_Save, which reads txtMU.
            If Session("gi_ELShowMarkup") = False Then
                txtMU.Style.Add("display", "none")
            Else
                txtMU.Style.Add("display", "block")
            End If
            lblMU.Visible = Session("gi_ELShowMarkup")
            txtchgAmt.Visible = Session("gi_ELShowCostAmount")
            lblAmount.Visible = Session("gi_ELShowCostAmount")

        Else

            chkApproved.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The list is cleared first so that repeated calls do not append duplicate days. Page_Load
    ''' always asks for 31, and the client-side date validation attached in fp_GetOtherSettings
    ''' handles shorter months.
    ''' </summary>
    Private Sub AddDays(ByVal days As Int16)
        Dim z As Integer

        If ddDay.Items.Count > 0 Then ddDay.Items.Clear()
        ' fills the dropdown list box with the passed number
        For z = 1 To days
            ddDay.Items.Add(z.ToString)
        Next
    End Sub

    Private Sub Addyears()
        ' function that will loop from 1970 to 2020 (or next year, if later) AND
        ' add them to the dropdown list year
        Dim iProjectYear As Integer

        For iProjectYear = 1970 To Math.Max(2020, Date.Today.Year + 1)
            ddYear.Items.Add(iProjectYear.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Splits the selected project text on the pipe and shows the trimmed second piece as the
    ''' project name.
    ''' </summary>
    Private Sub GetProjectName()

        Dim strProjectIDFromddProjID As String
        Dim arrProjectID As String()

        ' function that finds the projectid and name in the ddProjeckID
        ' cmbid format is:  <project id> <.> <project name>
        strProjectIDFromddProjID = ddProjID.SelectedItem.ToString
        arrProjectID = strProjectIDFromddProjID.Split("|")

        ' returns the projects name to the TextBox
        lblProjectName.Text = arrProjectID(1).Trim
    End Sub

    ''' <summary>
    ''' The True argument ends the current response after the redirect is issued.
    ''' </summary>
    Protected Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Response.Redirect("mExpViewer.aspx", True)
    End Sub

    ''' <summary>
    ''' The presence of the ELID key decides whether fp_Save treats the entry as existing. The page
    ''' redirects to the viewer only on success, so a failed save stays on the page showing its
    ''' message.
    ''' </summary>
    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        If Request.QueryString.Get("ELID") Is Nothing Then
            If fp_Save(False) = True Then
                Response.Redirect("mExpViewer.aspx", True)
            End If
        Else
            If fp_Save(True) = True Then
                Response.Redirect("mExpViewer.aspx", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Collects the form values, resolves defaults from the Expense table, and then calls
    ''' saveExpenseLog or updateExpenseLog, gated by permissions. It returns True only when the
    ''' called routine succeeds. Every early exit returns the Boolean default, False.
    ''' </summary>
    Private Function fp_Save(ByVal pIsExisting As Boolean) As Boolean
        Dim dblExpenseUnits As Decimal
        Dim dateChargeDate As DateTime
        Dim dblExpenseMarkUP As Decimal
        Dim dblExpenseReturnCharge As Decimal
        Dim iBillableFromExpenseTable As Int16

        Dim strELMemo As String = String.Empty
        Dim strELID As String = String.Empty
        Dim strMemoText As String = String.Empty
        Dim strEmpID As String = String.Empty
        Dim strProjID As String = String.Empty
        Dim strCost As String = String.Empty
        Dim strUnits As String = String.Empty
        Dim strMarkup As String = String.Empty
        Dim strExpID As String = String.Empty

        Dim strSQL As String
        Dim strELDesc As String = String.Empty

        Dim strMarkupSQL As String
        Dim strExpSQL As String
        Dim blnCheckMemo As Boolean = False
        Dim blnMemoNull As Boolean = False
        Dim blnMemoUpdated As Boolean = False

        Dim strErrMsg As String = String.Empty

        ' Add versus update is decided again below from this value. With "?ELID=" the key exists
        ' but the value is empty, so pIsExisting is True while the add path runs.
        strELID = Request.QueryString.Get("ELID")
        Dim strMsg As String = ""
        Dim strMode As String = "success"

        'Populate the parameters to pass to update data table

        dateChargeDate = mdlGProc.gf_ConvertDateToString(ddDay.SelectedValue, ddMonth.SelectedValue, ddYear.SelectedValue)
        strEmpID = Session("gs_UserID")
        ' The value "P1 |. Alpha" split on " |. " gives "P1". The blank first item gives "", which
        ' makes the check below fail.
        strProjID = Split(ddProjID.SelectedValue, " |. ")(0)
        strExpID = Split(ddExpID.SelectedValue, " |. ")(0)

        ' A blank project or expense choice returns False with no message, so cmdSave_Click simply
        ' stays on the page.
        If strEmpID = "" Or strProjID = "" Or strExpID = "" Then
            fp_Save = False
            Exit Function
        End If

        If Session("giELAccesBillCol") = False Then 'Saving billable value based on Billable for the selected expID, ExpID is always B in the dropdown text.

            Try
                ' A failed lookup or conversion falls back to -1. The checkbox then becomes
                ' checked, because any nonzero value converts to True. An ExpBillable of 0 leaves
                ' it unchecked.
                iBillableFromExpenseTable = (CShort(mdlGProc.gf_ExecuteQueryScalar("SELECT ExpBillable FROM Expense WHERE ExpID = '" & ff_QuoteSql(strExpID) & "';", _
                                                                                      CType(Session("CnGlobal"), OleDb.OleDbConnection))))
            Catch ex As Exception
                iBillableFromExpenseTable = -1
            End Try
            chkBillable.Checked = iBillableFromExpenseTable
        ElseIf chkBillable.Checked = True Then
            ' Boolean True stored in an Int16 becomes -1, matching the -1 convention used
            ' elsewhere.
            iBillableFromExpenseTable = True
        Else
            iBillableFromExpenseTable = False
        End If



        'If the description may be edited take it from the screen, otherwise get the original description from the expense table.
        If Session("gi_ELAllowDescriptionEdit") = True Then
            strELDesc = txtELDescription.Text.Trim

            ' Descriptions are cut to 100 characters before cleaning. A 130-character entry keeps
            ' its first 100.
            If strELDesc.Length > 100 Then
                strELDesc = strELDesc.Substring(0, 100)
            End If
            strELDesc = mdlGProc.gf_CleanString(strELDesc)
        Else
            ' Without edit rights, the expense's own description is used no matter what the box
            ' shows.
            strExpSQL = "SELECT ExpDescription FROM Expense WHERE ExpID = '" & ff_QuoteSql(strExpID) & "';"
            strELDesc = mdlGProc.gf_ExecuteQueryScalar(strExpSQL, CType(Session("CnGlobal"), OleDb.OleDbConnection))
        End If


        strUnits = txtUnits.Text.Trim
        ' An empty units box means one unit.
        If strUnits = "" Then strUnits = "1"

        dblExpenseUnits = mdlGProc.gf_ConvertUSNumToGlobalDecimal(strUnits)


        strMarkup = txtMU.Text.Trim
        Try
            ' An empty markup box is written back as "0" so that the saved value and the display
            ' agree.
            If strMarkup = "" Then
                strMarkup = "0"
                txtMU.Text = "0"
            End If

            'bug in convert date from excel 2007 to 2003 if user enetered 1 it returns 1/1/2008 this sometimes causes app to crash
            'so only covert if changed
            If Session("PreviousMarkUP") <> strMarkup Then
                ' When the typed markup differs from the session value, the typed text is parsed.
                ' Otherwise the markup is reread from the Expense table, with empty treated as 0.
                dblExpenseMarkUP = mdlGProc.gf_ConvertUSNumToGlobalDecimal(txtMU.Text.Trim)
                dblExpenseReturnCharge = dblExpenseMarkUP
            Else
                strMarkupSQL = "SELECT ExpMarkup FROM Expense WHERE ExpID = '" & ff_QuoteSql(strExpID) & "';"
                strMarkup = mdlGProc.gf_ExecuteQueryScalar(strMarkupSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If strMarkup = "" Then strMarkup = "0"
                dblExpenseMarkUP = CType(strMarkup, Decimal)
                dblExpenseReturnCharge = dblExpenseMarkUP
            End If

        Catch ex As OverflowException
            ' Only an overflow is caught here. It adds a line to the error text, and the check
            ' below then stops the save.
            blnMemoNull = True
            strErrMsg = strErrMsg & "Value is too large for Mark Up field." & Chr(13) & Chr(10)

        End Try
        ' The accumulated message is shown through Alert, and the save stops before any database
        ' write.
        If strErrMsg <> "" Then
            Alert.Show(strErrMsg.TrimEnd(), "alert")
            Return False
        End If

        strCost = txtCost.Text.Trim
        strMemoText = ""
        blnCheckMemo = True
        strELMemo = ""

        ' For a new entry, a typed memo wins. Otherwise the expense's default Exp_Memo is used, or
        ' "" if that is empty.
        strMemoText = txtELMemo.Text.Trim
        If pIsExisting = False Then
            blnMemoUpdated = False
            If strMemoText <> "" Then
                blnCheckMemo = False
                strELMemo = mdlGProc.gf_CleanString(strMemoText)
            Else
                strSQL = "SELECT Exp_Memo FROM Expense WHERE ExpID = '" & ff_QuoteSql(strExpID) & "';"
                Dim dv_Memo As String = mdlGProc.gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
                If dv_Memo <> "" Then
                    blnCheckMemo = False
                    strELMemo = mdlGProc.gf_CleanString(dv_Memo)
                Else
                    blnCheckMemo = True
                    strELMemo = ""
                End If
            End If
        Else
            ' The `& ""` on both sides makes a missing snapshot compare as empty. For example, an
            ' unchanged memo "abc" against the snapshot "abc" gives False, so the memo is not
            ' rewritten.
            If (Session("orgMemo") & "") <> strMemoText & "" Then blnMemoUpdated = True Else blnMemoUpdated = False
            If strMemoText <> "" Then
                blnCheckMemo = False
                strELMemo = mdlGProc.gf_CleanString(strMemoText)
            Else
                blnCheckMemo = True
                strELMemo = ""
            End If
        End If


        ' This tests the value, not the presence of the key, which is why an empty ELID takes the
        ' add path.
        If strELID = "" Then

            If Session("giELAllowAddNew") = True Then 'ADDing a expense log
                ' strMsg is passed ByRef, so any validation text from the routine comes back here
                ' for display.
                If saveExpenseLog(dateChargeDate.ToString, dblExpenseUnits, strCost, strExpID, strEmpID, strProjID, strELDesc, strMsg, strELMemo, dblExpenseMarkUP) = True Then
                    fp_Save = True
                Else
                    ' Failure text is written to the browser status bar. An empty strMsg shows
                    ' nothing.
                    If strMsg <> "" Then
                        strMode = "failed"
                        Page.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "Alert Message", "<script language=Javascript>window.status='" & strMsg & "' </script>")
                    End If
                End If
            Else
                Page.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "Alert Message", "<script language=Javascript>window.status='Your security settings do not allow to add new expense entries.' </script>")
            End If
        Else

            ' Updates need the update permission. Without it, only the status-bar notice is
            ' emitted and the function returns False.
            If Session("giELAllowUpdate") = True Then
                If updateExpenseLog(dateChargeDate.ToString, dblExpenseUnits, strCost, strExpID, strEmpID, strProjID, strELDesc, strELID, strMsg, blnMemoUpdated, strELMemo, dblExpenseMarkUP) = True Then
                    fp_Save = True
                Else
                    If strMsg <> "" Then
                        strMode = "failed"
                        Page.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "Alert Message", "<script language=Javascript>window.status='" & strMsg & "' </script>")
                    End If
                End If
            Else
                Page.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "Alert Message", "<script language=Javascript>window.status='Your security settings do not allow to update existing expense entries.' </script>")
            End If
        End If

    End Function


    ''' <summary>
    ''' Reads ExpCost for the given expense, treating an empty result as 0. It writes the value into
    ''' txtCost and returns it as a Double.
    ''' </summary>
    Private Function ff_GetRatesFromExpenseTable(ByVal pExpenseID As String) As Double

        'This function goes to the Expense table and gets the Cost and returns it

        Dim strExpCost As String
        Dim dblExpCost As Double
        Dim dblReturnExpCost As Double
        Dim strSQL As String

        strSQL = "SELECT ExpCost FROM Expense WHERE ExpID = '" & ff_QuoteSql(pExpenseID.Trim) & "';"
        strExpCost = mdlGProc.gf_ExecuteQueryScalar(strSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))

        If strExpCost = "" Then strExpCost = "0"

        dblExpCost = CType(strExpCost, Decimal)

        ' The cost box is overwritten as a side effect, so callers change what the form shows.
        txtCost.Text = CStr(dblExpCost)

        dblReturnExpCost = dblExpCost


        ff_GetRatesFromExpenseTable = dblReturnExpCost
    End Function


    ''' <summary>
    ''' Accepts any object. Nothing &amp; "" yields "", and a value like O'Brien becomes O''Brien,
    ''' so embedded quotes do not end the literal.
    ''' </summary>
    Private Function ff_QuoteSql(ByVal pValue As Object) As String
        'doubles the single quotes so the value can be placed inside a quoted SQL literal
        Return CStr(pValue & "").Replace("'", "''")
    End Function


    ''' <summary>
    ''' Validates and inserts a new expense entry through BQExpenseLog.ExpenseEntry. It runs
    ''' date-window, negative-value, memo-required, budget-membership and cost checks in that order.
    ''' Any failure returns False, usually with text in rtnMessage. On success it returns the insert
    ''' result and shows the component's ReturnMessage.
    ''' </summary>
    Private Function saveExpenseLog(ByVal pDate As String, ByVal pUnits As String, ByVal pCost As String, ByVal pExpense As String, ByVal pEmployee As String, ByVal pProject As String, ByVal pELDescription As String, ByRef rtnMessage As String, ByVal pMemo As String, ByVal pELMarkUp As String) As Boolean

        Dim sDate As String = pDate
        Dim sExpense As String
        Dim iReturnValue As Boolean
        Dim udcExpenseLog As BQExpenseLog.ExpenseEntry 'Use the namespace and the class created a variable (crated a variable for the Expensentry class so that you can use things inside it)
        Dim iMemoRequired As Integer
        Dim bolAllowZeroHourEntries As Boolean
        bolAllowZeroHourEntries = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "1", False, "")
        Dim strBudgetID As String
        Dim iUseEmpfromBudgetOnly As Short
        Dim strEmployeeSQL As String
        Dim cmdEMD As System.Data.OleDb.OleDbCommand
        Dim drEMD As System.Data.OleDb.OleDbDataReader
        Dim DaysToAdjust As Integer
        Dim iDateEnteredPreviousExpense As Integer
        Dim iDateEnteredFutureExpense As Integer
        Dim strMessageToDisplay As String

        ' The caller passes Decimal values into these String parameters, so they arrive already
        ' converted to text. Empty units still default to "1".
        If pUnits <> "" Then
            pUnits = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pUnits)
        Else
            pUnits = "1"
        End If

        ' The sign gives the direction. An entry 3 days before today yields 3 (past), today yields
        ' 0, and an entry 2 days ahead yields -2. Using the short date string drops the time of
        ' day.
        DaysToAdjust = DateDiff(DateInterval.Day, CDate(sDate), CDate(Now.ToShortDateString))
        ' The windows apply only when date adjustment is not allowed. With a 365-day limit, an
        ' entry 400 days old is rejected and one 300 days old passes.
        If Session("giELAllowAdjustDate") = False Then
            iDateEnteredPreviousExpense = Session("DATE_ENT_OLDER_EXP")
            iDateEnteredFutureExpense = Session("DATE_ENT_GREATER_EXP")

            Select Case DaysToAdjust
                Case 0
                Case Is > 0  'PREVIOUS DAYS
                    If DaysToAdjust > iDateEnteredPreviousExpense Then
                        strMessageToDisplay = "Your security settings restrict you from recording a expense entry \n"
                        strMessageToDisplay += "that is more than " & iDateEnteredPreviousExpense & " days old."
                        rtnMessage = strMessageToDisplay
                        saveExpenseLog = False
                        Exit Function
                    End If
                Case Is < 0   'FUTURE DAYS
                    If Math.Abs(DaysToAdjust) > iDateEnteredFutureExpense Then
                        strMessageToDisplay = "Your security settings restrict you from recording a expense entry \n"
                        strMessageToDisplay = strMessageToDisplay & "that is more than " & iDateEnteredFutureExpense & " days in advance."
                        rtnMessage = strMessageToDisplay
                        saveExpenseLog = False
                        Exit Function
                    End If
            End Select
        End If

        ' VB converts the string units to a number for the comparison. A negative value is
        ' rejected without a message when negatives are not allowed.
        If Session("AllowNegTE") = False And (pUnits < 0 Or Val(pCost) < 0) Then
            saveExpenseLog = False
            Exit Function
        End If
        ' A message already present in the ByRef argument also stops the save. fp_Save passes an
        ' empty one.
        If rtnMessage <> "" Then
            saveExpenseLog = False
            Exit Function
        End If

        sExpense = pExpense

        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            udcExpenseLog = New BQExpenseLog.ExpenseEntry(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQExpenseLog.DataBaseType.MSAccess)
        Else
            udcExpenseLog = New BQExpenseLog.ExpenseEntry(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQExpenseLog.DataBaseType.SQL)
        End If

        'CHECK TO SEE IF Memo Req is checked
        udcExpenseLog.ExpenseTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Expense WHERE ExpID='" & ff_QuoteSql(pExpense) & "'", 0, 10, 10, False)
        ' The employee and project rows are loaded into the component. The project row is read
        ' directly below, so the project must exist.
        udcExpenseLog.EmployeeTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Employee WHERE EmployeeID='" & ff_QuoteSql(pEmployee) & "'", 0, 10, 10, False)
        udcExpenseLog.ProjectTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Project WHERE ProjectID='" & ff_QuoteSql(pProject) & "'", 0, 10, 10, False)

        ' The maximum TEMemoRequired over the selected project's rows decides whether a memo is
        ' required. A null result becomes "" and Val("") = 0, which means not required.
        iMemoRequired = Val(udcExpenseLog.ProjectTable.Compute("MAX(TEMemoRequired)", "ProjectID='" & ff_QuoteSql(Split(ddProjID.SelectedValue, " |. ")(0)) & "'") & "")
        If iMemoRequired Then
            ' The required-memo test looks at the memo box itself, so the default expense memo
            ' chosen in fp_Save does not satisfy it.
            If txtELMemo.Text.Trim = "" Then
                Alert.Show("Memo is a required field.", "alert")
                saveExpenseLog = False
                Exit Function
            End If
        End If

        'The following code checks to see if the expense that the user is now recording needs to be linked to a certain budget, if yes then code
        'checks to see if the group/employee id selected is a part of that budget before recording else a nice error message is flashed otherwise its 
        'absolutely fine to record the expense
        strBudgetID = udcExpenseLog.ProjectTable.Rows(0).Item("BudgetID") & ""
        ' The budget check runs only when the project both restricts entries to budget employees
        ' and has a non-empty budget ID.
        iUseEmpfromBudgetOnly = udcExpenseLog.ProjectTable.Rows(0).Item("Use_EmpfromBudgetOnly") & ""

        If iUseEmpfromBudgetOnly = True And strBudgetID <> "" Then
            strEmployeeSQL = "SELECT EmployeeID FROM BudgetExpense WHERE "
            strEmployeeSQL = strEmployeeSQL & "BudgetID = '" & ff_QuoteSql(strBudgetID) & "' AND "
            strEmployeeSQL = strEmployeeSQL & "EmployeeID = '" & ff_QuoteSql(udcExpenseLog.EmployeeID) & "';"
            ' The first query looks for the employee directly in the budget's expense rows.
            cmdEMD = New OleDb.OleDbCommand(strEmployeeSQL, CType(Session("cnGlobal"), OleDb.OleDbConnection))
            drEMD = cmdEMD.ExecuteReader

            If drEMD.Read = False Then
                'the entered employee corressponds to a budget specific to a project so we need to make sure
                'the entered emp id is in the budetExpense table before adding it to the ExpenseEntry table
                'if not we need to stop and give an error message.
                'we will need to check if a EGroup is used in the budget so this is another step
                'if entered employee id is part of Egroup then allow entry, check to see if employe id is part of that group
                drEMD.Close()

                ' The same command is reused for the group lookup. The first reader is closed
                ' before ExecuteReader runs again, and the employee ID is bound as the positional
                ' "?" parameter.
                strEmployeeSQL = "SELECT EmployeeGroupDetail.EmployeeID FROM BudgetExpense INNER JOIN EmployeeGroupDetail "
                strEmployeeSQL = strEmployeeSQL & "ON BudgetExpense.EGID = EmployeeGroupDetail.EGID WHERE "
                strEmployeeSQL = strEmployeeSQL & "((BudgetExpense.BudgetID = '" & ff_QuoteSql(strBudgetID) & "') AND (EmployeeGroupDetail.EmployeeID = ?));"
                cmdEMD.CommandText = strEmployeeSQL
                cmdEMD.Parameters.AddWithValue("?", udcExpenseLog.EmployeeID)
                drEMD = cmdEMD.ExecuteReader
                If drEMD.Read = False Then
                    If drEMD.IsClosed = False Then drEMD.Close()
                    drEMD = Nothing
                    cmdEMD = Nothing

                    ' The message uses the session custom labels for project, budget and employee,
                    ' so the wording follows each installation's terms.
                    rtnMessage = "You are not allowed to record expenses against this " & Session("gs_Project_CusLabels_0") & ". REASON: The " & Session("gs_Project_CusLabels_0") & " has a " & Session("Budget_CustomLabel") & " associated to it. " & _
                        "Also, the " & Session("gs_Project_CusLabels_0") & " settings have been restricted to log expenses to the " & Session("gs_Employee_CusLabels_0") & " who are listed in the budget. Your " & Session("gs_Employee_CusLabels_0") & " id is not a part of that budget and hence restricted."
                    saveExpenseLog = False
                    Exit Function
                Else
                    drEMD.Close()
                End If
            End If
            ' The reader and command are released on every path that continues past the budget
            ' check.
            If drEMD.IsClosed = False Then drEMD.Close()
            drEMD = Nothing
            cmdEMD = Nothing

        Else
            'not use empl only no effect on expense recording
        End If

        ' Without description edit rights, no description is set here, so the component keeps
        ' whatever its own default is.
        If Session("gi_ELAllowDescriptionEdit") = True Then
            If pELDescription <> String.Empty Then
                If pELDescription.Length > 100 Then
                    pELDescription = pELDescription.Substring(0, 100)
                End If
            End If

            udcExpenseLog.Description = pELDescription
        End If

        udcExpenseLog.Billable = chkBillable.Checked
        ' A disabled reimbursable box means the user has no right to change it, so the expense's
        ' Reimbursable column decides. Any nonzero value means True.
        If chkReimb.Enabled = False Then
            udcExpenseLog.Reimbursable = Val(udcExpenseLog.ExpenseTable.Rows(0).Item("Reimbursable") & "") <> 0
        Else
            udcExpenseLog.Reimbursable = chkReimb.Checked
        End If
        ' New entries are always saved with zero tax rates.
        udcExpenseLog.Tax1 = 0
        udcExpenseLog.Tax2 = 0
        udcExpenseLog.Tax3 = 0

        If pUnits <> "" Then
            udcExpenseLog.Units = pUnits
        Else
            udcExpenseLog.Units = 1
        End If

        ' A typed cost wins. Otherwise ExpCost is used, and a null or zero ExpCost rejects the
        ' save with a message.
        If pCost <> "" Then
            udcExpenseLog.ELCost = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pCost)
        Else
            If IsDBNull(udcExpenseLog.ExpenseTable.Rows(0).Item("ExpCost")) OrElse udcExpenseLog.ExpenseTable.Rows(0).Item("ExpCost") = 0 Then
                rtnMessage = "The highlighted items have zero cost value. Please enter the approporiate cost value."
                saveExpenseLog = False
                Exit Function
            Else
                udcExpenseLog.ELCost = udcExpenseLog.ExpenseTable.Rows(0).Item("ExpCost")
            End If
        End If

        udcExpenseLog.Markup = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pELMarkUp)


        ' The date string is wrapped in # marks and parsed back into a Date for the entry.
        udcExpenseLog.ELDate = CDate("#" & pDate & "#")
        udcExpenseLog.ApprovalStatus = 0

        Dim intAutoApproveEL As Double

        ' Project auto-approval, employee auto-approval, no post permission and self-approval
        ' being disallowed each set ELPosted to True.
        intAutoApproveEL = CDbl(mdlGProc.gf_ExecuteQueryScalar("SELECT AutoApproveEL FROM Project WHERE ProjectID = '" & ff_QuoteSql(pProject) & "';", _
                                                               CType(Session("CnGlobal"), OleDb.OleDbConnection)))
        If intAutoApproveEL <> 0 Then
            udcExpenseLog.ELPosted = True
        End If

        Dim iAutoApproveExpenseEntryBasedonEmpTbl As String = mdlGProc.gf_ExecuteQueryScalar("SELECT AutoApproveExpense FROM Employee WHERE EmployeeID = '" & ff_QuoteSql(pEmployee) & "';", _
                                                                                             CType(Session("CnGlobal"), OleDb.OleDbConnection))
        ' An empty AutoApproveExpense value is skipped before Integer.Parse runs. Only a nonzero
        ' number sets ELPosted.
        If iAutoApproveExpenseEntryBasedonEmpTbl.Trim <> "" AndAlso Integer.Parse(iAutoApproveExpenseEntryBasedonEmpTbl.Trim) <> 0 Then
            udcExpenseLog.ELPosted = True
        End If

        If Session("giELAllowPost") = False Then
            udcExpenseLog.ELPosted = True
        End If

        'This is the sitution where the user is an employee and has "Enter My own Expense Entries when submitting", the permission is turnedoff and the
        'the current work submitted is his own work so we kinda auto appove it.
        If Session("gs_UserID").ToUpper = pEmployee.ToUpper And Session("gi_ELAllowApproveMyExpenseEntries") = False Then
            udcExpenseLog.ELPosted = True
        End If

        If udcExpenseLog.ApprovalStatus = 0 Then
            'Allow user to determine approval status only if queue is off.
            'if the queue is on leave the status as it is.
            If chkApproved.Checked Then
                udcExpenseLog.ELPosted = True
            Else
                udcExpenseLog.ELPosted = False
            End If
        Else
            udcExpenseLog.ELPosted = True
        End If

        ' A memo is attached only when one exists. It is then flagged for the invoice and not for
        ' the journal.
        If pMemo <> "" Then
            udcExpenseLog.Memo = pMemo
            udcExpenseLog.ShowMemoOnJournal = False
            udcExpenseLog.ShowMemoOnInvoice = True
        End If

        ' Other1 to Other3 are copied from the chosen expense, one scalar query each.
        udcExpenseLog.Other1 = mdlGProc.gf_ExecuteQueryScalar("SELECT Expense.Other1 FROM Expense WHERE ExpID = '" & ff_QuoteSql(sExpense) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))
        udcExpenseLog.Other2 = mdlGProc.gf_ExecuteQueryScalar("SELECT Expense.Other2 FROM Expense WHERE ExpID = '" & ff_QuoteSql(sExpense) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))
        udcExpenseLog.Other3 = mdlGProc.gf_ExecuteQueryScalar("SELECT Expense.Other3 FROM Expense WHERE ExpID = '" & ff_QuoteSql(sExpense) & "';", CType(Session("cnGlobal"), OleDb.OleDbConnection))

        ' chkSub holds the user's isSub flag from Page_Load, stored back as "-1" or "0".
        udcExpenseLog.IsSub = IIf(chkSub.Checked, "-1", "0")
        udcExpenseLog._ELNewEntry = True
        udcExpenseLog._EL_FromMobile = True
        ' The new-entry and mobile flags are set just before the insert.
        iReturnValue = udcExpenseLog.InsertExpenseLog("")

        rtnMessage = udcExpenseLog.ReturnMessage
        ' The component's message is shown as a browser alert whether the insert succeeded or not.
        ' It is also returned through rtnMessage.
        Page.ClientScript.RegisterClientScriptBlock(GetType(mAddEditEL), "Alert Message", "<script language=Javascript>alert('" & udcExpenseLog.ReturnMessage & "') </script>")

        Return iReturnValue

    End Function

    ''' <summary>
    ''' Loads the stored entry by ELID, applies the edited values and saves it with
    ''' UpdateExpenseEntry. Posted entries without posted-edit rights, and dates on or before the
    ''' closing date, are left unchanged.
    ''' </summary>
    Private Function updateExpenseLog(ByVal pDate As String, ByVal pUnits As String, ByVal pCost As String, ByVal pExpense As String, ByVal pEmployee As String, ByVal pProject As String, ByVal pELDescription As String, ByVal pELID As String, ByRef rtnMessage As String, ByVal pMemoUpdated As Boolean, ByVal pMemo As String, ByVal pELMarkUp As String) As Boolean

        Dim sDate As String = pDate
        Dim sExpense As String
        Dim udcExpenseLog As BQExpenseLog.ExpenseEntry 'Use the namespace and the class created a variable (crated a variable for the Expensentry class so that you can use things inside it)
        Dim dblOldUnits As Double

        Dim bolAllowZeroHourEntries As Boolean
        bolAllowZeroHourEntries = mdlGProc.gf_GetSettings(CType(Session("cnGlobal"), OleDb.OleDbConnection), "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "1", False, "")

        ' Units are normalized as in saveExpenseLog. Empty units become "1".
        If pUnits <> "" Then
            pUnits = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pUnits)
        Else
            pUnits = "1"
        End If

        ' Same past and future window check as saveExpenseLog, with positive meaning days before
        ' today.
        Dim DaysToAdjust As Integer = DateDiff(DateInterval.Day, CDate(sDate), CDate(Now.ToShortDateString))
        If Session("giELAllowAdjustDate") = False Then
            'Compare Dayys based on security
            Dim iDateEnteredPreviousExpense As Integer = Session("DATE_ENT_OLDER_EXP")
            Dim iDateEnteredFutureExpense As Integer = Session("DATE_ENT_GREATER_EXP")
            Dim strMessageToDisplay As String

            Select Case DaysToAdjust
                Case 0

                Case Is > 0  'PREVIOUS DAYS

                    If DaysToAdjust > iDateEnteredPreviousExpense Then
                        strMessageToDisplay = "Your security settings restrict you from recording a expense entry \n"
                        strMessageToDisplay += "that is more than " & iDateEnteredPreviousExpense & " days old."
                        rtnMessage = strMessageToDisplay
                        updateExpenseLog = False
                        Exit Function
                    End If
                Case Is < 0   'FUTURE DAYS
                    If Math.Abs(DaysToAdjust) > iDateEnteredFutureExpense Then
                        strMessageToDisplay = "Your security settings restrict you from recording a expense entry \n"
                        strMessageToDisplay = strMessageToDisplay & "that is more than " & iDateEnteredFutureExpense & " days in advance."
                        rtnMessage = strMessageToDisplay
                        updateExpenseLog = False
                        Exit Function
                    End If
            End Select


        End If

        If Session("AllowNegTE") = False And (pUnits < 0 Or Val(pCost) < 0) Then
            updateExpenseLog = False
            Exit Function
        End If
        If rtnMessage <> "" Then
            updateExpenseLog = False
            Exit Function
        End If

        'Get the data from the expense tbale if the expense id is changed...
        sExpense = pExpense

        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            udcExpenseLog = New BQExpenseLog.ExpenseEntry(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQExpenseLog.DataBaseType.MSAccess)
        Else
            udcExpenseLog = New BQExpenseLog.ExpenseEntry(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQExpenseLog.DataBaseType.SQL)
        End If

        udcExpenseLog.ELID = pELID
        ' The stored entry is loaded first, so fields not set below, such as the old expense ID
        ' and ELPosted, come from the database.
        udcExpenseLog.GetExpenseEntryDetails("")

        udcExpenseLog.EmployeeTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Employee WHERE EmployeeID='" & ff_QuoteSql(pEmployee) & "'", 0, 10, 10, False)
        udcExpenseLog.ProjectTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Project WHERE ProjectID='" & ff_QuoteSql(pProject) & "'", 0, 10, 10, False)


        dblOldUnits = udcExpenseLog.Units


        ' Both branches load the chosen expense's row. Only when the expense differs from the
        ' stored one are taxes and billable refreshed from the new expense, with null rates
        ' becoming 0.
        If udcExpenseLog.ExpenseID = pExpense Then
            udcExpenseLog.ExpenseTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Expense WHERE ExpID='" & ff_QuoteSql(pExpense) & "'", 0, 10, 10, False)
        Else
            udcExpenseLog.ExpenseTable = mdlGProc.gf_GetDataTable(CType(Session("cnGlobal"), OleDb.OleDbConnection), "Select * FROM Expense WHERE ExpID='" & ff_QuoteSql(pExpense) & "'", 0, 10, 10, False)
            If Not udcExpenseLog.ExpenseTable Is Nothing Then
                If Not IsDBNull(udcExpenseLog.ExpenseTable.Rows(0).Item("Tax1_Rate")) Then
                    udcExpenseLog.Tax1 = CType(udcExpenseLog.ExpenseTable.Rows(0).Item("Tax1_Rate"), Double)
                Else
                    udcExpenseLog.Tax1 = 0
                End If

                If Not IsDBNull(udcExpenseLog.ExpenseTable.Rows(0).Item("Tax2_Rate")) Then
                    udcExpenseLog.Tax2 = CType(udcExpenseLog.ExpenseTable.Rows(0).Item("Tax2_Rate"), Double)
                Else
                    udcExpenseLog.Tax2 = 0
                End If

                If Not IsDBNull(udcExpenseLog.ExpenseTable.Rows(0).Item("Tax3_Rate")) Then
                    udcExpenseLog.Tax3 = CType(udcExpenseLog.ExpenseTable.Rows(0).Item("Tax3_Rate"), Double)
                Else
                    udcExpenseLog.Tax3 = 0
                End If
                udcExpenseLog.Billable = CInt(udcExpenseLog.ExpenseTable.Rows(0).Item("ExpBillable"))
            End If
        End If

        ' Without billable-column access, the expense's ExpBillable value always decides.
        ' Otherwise the checkbox does.
        If Session("giELAccesBillCol") = False Then 'Saving billable value based on Billable for the selected expID, ExpID is always B in the dropdown text.
            udcExpenseLog.Billable = CInt(udcExpenseLog.ExpenseTable.Rows(0).Item("ExpBillable"))
        Else
            udcExpenseLog.Billable = chkBillable.Checked
        End If
        ' A disabled reimbursable box takes the expense's value, and a DBNull value becomes False.
        If chkReimb.Enabled = False Then
            If Not IsDBNull(udcExpenseLog.ExpenseTable.Rows(0).Item("Reimbursable")) Then
                udcExpenseLog.Reimbursable = CType(udcExpenseLog.ExpenseTable.Rows(0).Item("Reimbursable"), Integer)
            Else
                udcExpenseLog.Reimbursable = False
            End If

        Else
            udcExpenseLog.Reimbursable = chkReimb.Checked
        End If

        'If the description may be edited take it from the screen, otherwise use the original description from the expense table.
        If Session("gi_ELAllowDescriptionEdit") = True Then
            udcExpenseLog.Description = (pELDescription)
        Else
            ' Unlike saveExpenseLog, a description without edit rights is reset to the expense's
            ' own description.
            udcExpenseLog.Description = udcExpenseLog.ExpenseTable.Rows(0).Item("ExpDescription")

        End If

        If pUnits <> "" Then
            udcExpenseLog.Units = pUnits
        Else
            udcExpenseLog.Units = 1
        End If

        ' A typed cost wins. Otherwise a null or zero ExpCost stops the update with a message.
        If pCost <> "" Then
            udcExpenseLog.ELCost = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pCost)
        Else
            If IsDBNull(udcExpenseLog.ExpenseTable.Rows(0).Item("ExpCost")) OrElse udcExpenseLog.ExpenseTable.Rows(0).Item("ExpCost") = 0 Then
                rtnMessage = "The highlighted items have zero cost value. Please enter the approporiate cost value."
                updateExpenseLog = False
                Exit Function
            Else
                udcExpenseLog.ELCost = udcExpenseLog.ExpenseTable.Rows(0).Item("ExpCost")
            End If
        End If

        'Allow the entry to change if the checkbox for the posted is allowed
        If Not udcExpenseLog.ELPosted = 0 Then
            ' A posted entry without posted-edit rights jumps to the end. The return value stays
            ' False and rtnMessage stays empty, so fp_Save shows nothing and the page stays.
            If Session("gi_ELAllowPostedEdit") = False Then
                GoTo finished

            End If
        End If


        udcExpenseLog.Markup = mdlGProc.gf_ConvertUSNumToGlobalDecimal(pELMarkUp)


        ' The approver is recorded as the current user, upper-cased.
        udcExpenseLog.ApprovedBy = UCase(Session("gs_UserID"))
        udcExpenseLog.ELDate = CDate("#" & pDate & "#")
        ' The same approval sequence as saveExpenseLog follows. If ApprovalStatus still reads 0,
        ' the approval checkbox has the last word on ELPosted.
        udcExpenseLog.ApprovalStatus = 0

        Dim intAutoApproveEL As Double
        Dim intAutoApproveExpenseEntryBasedonEmpTbl As String

        intAutoApproveEL = CDbl(mdlGProc.gf_ExecuteQueryScalar("SELECT AutoApproveEL FROM Project WHERE ProjectID = '" & ff_QuoteSql(pProject) & "';", _
                                                               CType(Session("CnGlobal"), OleDb.OleDbConnection)))
        If intAutoApproveEL <> 0 Then
            udcExpenseLog.ELPosted = True
        End If

        intAutoApproveExpenseEntryBasedonEmpTbl = mdlGProc.gf_ExecuteQueryScalar("SELECT AutoApproveExpense FROM Employee WHERE EmployeeID = '" & ff_QuoteSql(pEmployee) & "';", _
                                                                                 CType(Session("CnGlobal"), OleDb.OleDbConnection))

        If intAutoApproveExpenseEntryBasedonEmpTbl.Trim <> "" AndAlso Integer.Parse(intAutoApproveExpenseEntryBasedonEmpTbl.Trim) <> 0 Then
            udcExpenseLog.ELPosted = True
        End If

        If Session("giELAllowPost") = False Then
            udcExpenseLog.ELPosted = True
        End If

        'This is the sitution where the user is an employee and has "Enter My own Expense Entries when submitting", the permission is turnedoff and the
        'the current work submitted is his own work so we kinda auto appove it.
        If Session("gs_UserID").ToUpper = pEmployee.ToUpper And Session("gi_ELAllowApproveMyExpenseEntries") = False Then
            udcExpenseLog.ELPosted = True
        End If


        If udcExpenseLog.ApprovalStatus = 0 Then
            'Allow user to determine approval status only if queue is off.
            'if the queue is on leave the status as it is.
            If chkApproved.Checked Then
                udcExpenseLog.ELPosted = True
            Else
                udcExpenseLog.ELPosted = False
            End If
        Else
            udcExpenseLog.ELPosted = True
        End If

        ' The memo is written only when fp_Save found that it differs from the snapshot taken in
        ' FillControls.
        If pMemoUpdated = True Then
            udcExpenseLog.Memo = pMemo
        End If

        Dim blnUpdatedata As Boolean

        ' Only entries dated after the session closing date are saved. An earlier or equal date
        ' shows an alert and leaves the result False.
        If CDate(sDate) > Session("gs_ClosingDate") Then
            blnUpdatedata = udcExpenseLog.UpdateExpenseEntry()
            updateExpenseLog = blnUpdatedata
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "Alert Message", "<script language=Javascript> alert('Expense Entry with date prior to the closing date cannot be updated.'); </script>")
        End If
finished:
    End Function

    ''' <summary>
    ''' The expense list depends on the chosen project, so each project change rebuilds it on the
    ''' postback.
    ''' </summary>
    Protected Sub ddProjID_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddProjID.SelectedIndexChanged
        ' called if the index in the combobox boxes change
        ' the expense dropdown box is being repopulated with data based on the project id
        FillExpListPcData()

    End Sub

    ''' <summary>
    ''' Rebuilds the expense dropdown for the selected project with the same list options as
    ''' Page_Load. It then resets the billable box, markup and sub flag to match.
    ''' </summary>
    Protected Sub FillExpListPcData()

        ' fills the listing window with the data that was retrieved

        If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            obj_GetDataTable = New GetDataTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            obj_GetDataTable = New GetDataTables(CType(Session("cnGlobal"), OleDb.OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' A blank project selection asks for expenses with no project filter, as on first load.
        If ddProjID.SelectedValue <> "" Then

            Dim strProjectIDFromlstProjList As String
            Dim arrProjectID As String()

            ' function that finds the projectid and name in the ddProjeckID
            ' cmbid format is:  <project id> <.> <project name>
            strProjectIDFromlstProjList = ddProjID.SelectedItem.ToString
            ' "P1 |. Alpha" split on "|" gives "P1 " and ". Alpha". The trimmed first piece, "P1",
            ' becomes the filter.
            arrProjectID = strProjectIDFromlstProjList.Split("|")


            obj_GetDataTable.CurrentProjectID = arrProjectID(0).Trim
        Else
            obj_GetDataTable.CurrentProjectID = ""

        End If


        ' These options repeat Page_Load's settings so that both lists are produced under the same
        ' security and size limits.
        obj_GetDataTable.CurrentUserLoggedIn = Session("gs_UserID")
        obj_GetDataTable.EmpFilter = String.Empty
        obj_GetDataTable.FiltersONOFF = False
        obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName" 'returns the Project ID and Project Name
        If Session("MaximumRecords") IsNot Nothing Then
            obj_GetDataTable.MaximumRecords = Session("MaximumRecords")
        Else
            obj_GetDataTable.MaximumRecords = 1000
        End If

        obj_GetDataTable.ProjectControl = True
        obj_GetDataTable.SkipEmployeeControl = Session("giEL_SkipEmployeeControl")
        obj_GetDataTable.GetAllEmployeeData = False
        obj_GetDataTable.EmployeeManagerSecurity = Session("gi_ELAllow_RUD_EmpMNGR")

        Dim dtbl_Expense As DataTable
        dtbl_Expense = obj_GetDataTable.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "")


        ' Rebinding replaces the old items and restores the blank first row, so an expense chosen
        ' for the previous project is cleared.
        If Not dtbl_Expense Is Nothing Then
            Dim NewRow As DataRow = dtbl_Expense.NewRow
            NewRow(0) = ""
            dtbl_Expense.Rows.InsertAt(NewRow, 0)
            ddExpID.DataSource = dtbl_Expense
            ddExpID.DataTextField = "ID"
            ddExpID.DataValueField = "ID"
            ddExpID.DataBind()
        End If

        ' The same index-4 and index-8 positions as Page_Load are used to take the billable flag
        ' and markup from the selected item's text.
        If ddExpID.Text <> "" Then
            If ddExpID.SelectedItem.Text.Split(" ")(4) = "B" Then chkBillable.Checked = True Else chkBillable.Checked = False
            txtMU.Text = ddExpID.SelectedItem.Text.Split(" ")(8)
        End If

        Dim isSub As Object
        isSub = mdlGProc.gf_ExecuteQueryScalar("SELECT isSub FROM Employee WHERE EmployeeID='" & ff_QuoteSql(Session("gs_UserID")) & "';", _
                                                CType(Session("cnGlobal"), OleDb.OleDbConnection))
        ' The sub flag is reloaded because this method can run without Page_Load's first-visit
        ' setup.
        If isSub.ToString = "-1" Then chkSub.Checked = True Else chkSub.Checked = False
    End Sub

End Class
