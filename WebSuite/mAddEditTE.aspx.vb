Imports System.Web.UI.WebControls
Imports WebSuite.AJAXEngine

'Adds or edits a time entry (mTimeViewer's New link and Edit command open it): the twin of mAddEditEL, held to the
'time card's security flags and settings
Public Class mAddEditTE
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblTitle, lblProjectName, lblMessage As Label
    Protected WithEvents ddProjID, ddActID, ddMonth, ddDay, ddYear As DropDownList
    Protected WithEvents txtHours, txtDescription, txtMemo As TextBox
    Protected WithEvents chkBillable, chkOT, chkApproved As CheckBox
    Protected WithEvents cmdSave, cmdCancel As Button

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a postback the lists and selections come back from view state, so refilling them here
        ' would reset what the user chose.
        If Page.IsPostBack Then Exit Sub
        If Session("giAllowToUseTC") = False Then
            Response.Write(gs_SecurityPermissionMessage)
            ' Response.End stops the page here, so a user without time card access gets only the
            ' permission message.
            Response.End()
        End If
        fp_FillList(ddProjID, BQENUMS.BQWS_TableName.Projects, "")
        fp_FillList(ddActID, BQENUMS.BQWS_TableName.Activities, "")
        ' Every month gets days 1 to 31; an impossible date such as 31 February is refused in
        ' fp_Save, where building it throws ArgumentOutOfRangeException.
        For iDay As Integer = 1 To 31
            ddDay.Items.Add(iDay.ToString())
        Next
        For iYear As Integer = 1970 To Math.Max(2020, Date.Today.Year + 1)
            ddYear.Items.Add(iYear.ToString())
        Next
        ' AbbreviatedMonthNames has a thirteenth entry, empty in twelve-month cultures, which
        ' Take(12) drops; each name is also its item's value, and gf_ConvertDateToString maps it
        ' back to a month number.
        ddMonth.DataSource = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames.Take(12)
        ddMonth.DataBind()
        mdlGProc.gp_SetDDmonthDDdayLocation(ddMonth, ddDay)

        Dim dEntryDate As Date = Date.Today
        If Request.QueryString.Get("TEID") Is Nothing Then
            lblTitle.Text = "Add Time Entry"
        Else
            lblTitle.Text = "Update Time Entry"
            Dim lsTE As BQWS_TimeEntry.TimeEntry = fp_TimeEntry()
            ' When the stored entry can't be loaded the form keeps its blank fields and today's
            ' date.
            If lsTE.GetTimeEntryDetails("") Then
                dEntryDate = lsTE.TEDate
                ' Values carry more than the bare ID, so fp_ListValue matches on the text before
                ' the first space; no match gives "", the blank first item.
                ddProjID.SelectedValue = fp_ListValue(ddProjID, lsTE.ProjectID)
                ' Activities are refilled for this entry's project before one is selected, so that
                ' the stored activity can be found in the list.
                fp_FillList(ddActID, BQENUMS.BQWS_TableName.Activities, lsTE.ProjectID)
                ddActID.SelectedValue = fp_ListValue(ddActID, lsTE.ActivityID)
                ' For an item "P100 |. Main Office" the last part after | is ". Main Office", and
                ' TrimStart leaves "Main Office".
                lblProjectName.Text = ddProjID.SelectedItem.Text.Split("|"c).Last().TrimStart("."c, " "c)
                txtHours.Text = lsTE.TEHours.ToString()
                txtDescription.Text = lsTE.Description
                txtMemo.Text = lsTE.Memo
                chkBillable.Checked = lsTE.Billable
                chkOT.Checked = lsTE.IsOverTime
                chkApproved.Checked = lsTE.Approved
            End If
        End If
        ddDay.SelectedValue = dEntryDate.Day.ToString()
        ddMonth.SelectedIndex = dEntryDate.Month - 1
        ddYear.SelectedValue = dEntryDate.Year.ToString()
        Page.Title = lblTitle.Text

        'What the time card security allows
        txtDescription.ReadOnly = Not Session("gi_TEAllowDescriptionEdit")
        txtMemo.Enabled = Session("giTEAllowMemo")
        chkBillable.Enabled = Session("giAllowBN_NB")
        chkOT.Enabled = Session("gi_TEAllow_OT")
        ' Approving needs both flags; fp_Save writes Approved only while this box is enabled, so
        ' otherwise Approved stays as the TimeEntry object holds it.
        chkApproved.Enabled = Session("giAllowToApproveTEs") AndAlso Session("gi_TEAllowApproveOwnTime")
    End Sub

    Private Function fp_TimeEntry() As BQWS_TimeEntry.TimeEntry
        ' JET connections use the MSAccess database type, all others SQL.
        fp_TimeEntry = New BQWS_TimeEntry.TimeEntry(Session("cnGlobal"), If(UCase(Session("gs_DataProvider")) = "JET", BQENUMS.BQWS_DataBaseType.MSAccess, BQENUMS.BQWS_DataBaseType.SQL))
        ' A missing TEID becomes "" through & "", which fp_Save reads as a new entry.
        fp_TimeEntry.TEID = Request.QueryString.Get("TEID") & ""
    End Function

    'Projects, or the activities of a project, that the user may record time to, under an empty first item
    Private Sub fp_FillList(ByVal pList As DropDownList, ByVal pTable As BQENUMS.BQWS_TableName, ByVal pProjectID As String)
        Dim obj_GetDataTable As New GetDataTables(Session("cnGlobal"), If(UCase(Session("gs_DataProvider")) = "JET", BQENUMS.BQWS_DataBaseType.MSAccess, BQENUMS.BQWS_DataBaseType.SQL))
        obj_GetDataTable.CurrentProjectID = pProjectID
        obj_GetDataTable.CurrentUserLoggedIn = Session("gs_UserID")
        obj_GetDataTable.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        obj_GetDataTable.MaximumRecords = If(Session("MaximumRecords"), 1000)
        obj_GetDataTable.ProjectControl = True
        obj_GetDataTable.SkipEmployeeControl = Session("giTE_SkipEmployeeControl")
        obj_GetDataTable.EmployeeManagerSecurity = Session("gi_TEAllow_RUD_EmpMNGR")
        Dim dtblList As DataTable = obj_GetDataTable.GetDataTable(pTable, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.TimeCardPage, "")
        ' The blank row at index 0 leaves nothing chosen by default, and fp_Save refuses a blank
        ' project or activity.
        dtblList.Rows.InsertAt(dtblList.NewRow(), 0)
        pList.DataSource = dtblList
        ' Text and value both come from the ID column, which is why callers split values on " |. "
        ' to get the bare ID.
        pList.DataTextField = "ID"
        pList.DataValueField = "ID"
        pList.DataBind()
    End Sub

    Private Function fp_ListValue(ByVal pList As DropDownList, ByVal pID As String) As String
        Dim liItem As ListItem = pList.Items.Cast(Of ListItem)().FirstOrDefault(Function(i) i.Value.Split(" "c)(0) = pID)
        Return If(liItem Is Nothing, "", liItem.Value)
    End Function

    Protected Sub ddProjID_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddProjID.SelectedIndexChanged
        ' Split of "" gives "", so clearing the project refills the activities with an empty
        ' project ID, as on the first load.
        fp_FillList(ddActID, BQENUMS.BQWS_TableName.Activities, Split(ddProjID.SelectedValue, " |. ")(0))
        lblProjectName.Text = If(ddProjID.SelectedValue = "", "", ddProjID.SelectedItem.Text.Split("|"c).Last().TrimStart("."c, " "c))
    End Sub

    Protected Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Response.Redirect("mTimeViewer.aspx", True)
    End Sub

    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        lblMessage.Text = fp_Save()
        ' An empty message means the save went through; any other text stays on the page with the
        ' user's input.
        If lblMessage.Text = "" Then Response.Redirect("mTimeViewer.aspx", True)
    End Sub

    'Saves the entry; the reason when it is refused
    Private Function fp_Save() As String
        Dim cnGlobal As OleDb.OleDbConnection = Session("cnGlobal")
        Dim lsTE As BQWS_TimeEntry.TimeEntry = fp_TimeEntry()
        Dim bolIsNew As Boolean = lsTE.TEID = ""
        Dim strProjID As String = Split(ddProjID.SelectedValue, " |. ")(0)
        Dim strActID As String = Split(ddActID.SelectedValue, " |. ")(0)
        If strProjID = "" OrElse strActID = "" Then Return "Please choose a " & Session("gs_Project_CusLabels_0") & " and an activity."

        If bolIsNew Then
            If Session("giTEAllowAddNew") = False Then Return "Your security settings do not allow to add new time entries."
            lsTE.EmployeeID = Session("gs_UserID")
        Else
            If Session("giTEAllowUpdate") = False Then Return "Your security settings do not allow to update existing time entries."
            ' The stored entry is reloaded so the billed and approved checks see saved values; it
            ' also supplies the EmployeeID used for the employee table.
            If Not lsTE.GetTimeEntryDetails("") Then Return lsTE.ReturnMessage
            If lsTE.BillStatus.ToUpper() = "P" AndAlso Session("gi_TEAllowBilledEdit") = False Then Return "A billed time entry cannot be updated."
            If lsTE.Approved AndAlso Session("gi_TEAllowPostedEdit") = False Then Return "An approved time entry cannot be updated."
        End If

        Dim decHours As Decimal
        Try
            ' Hours are parsed in invariant form, so 7.5 means seven and a half in any culture; an
            ' empty box counts as 0.
            decHours = mdlGProc.gf_ConvertUSNumToGlobalDecimal(If(txtHours.Text.Trim() = "", "0", txtHours.Text.Trim()))
        Catch ex As Exception
            Return "Please enter the hours as a number."
        End Try
        If decHours = 0 AndAlso mdlGProc.gf_GetSettings(cnGlobal, "FRMTIMECARD_ALLOW_ZEROHOUR_ENTRY", "1", False, "") = "0" Then Return "Time entries of zero hours are not allowed."
        If decHours < 0 AndAlso Session("AllowNegTE") = False Then Return "Time entries of negative hours are not allowed."

        'The date limits of the time card, unless the user may adjust dates beyond them
        Dim dEntryDate As Date
        Try
            ' The date string is built and parsed back in the current culture, so CDate reads it
            ' the same way.
            dEntryDate = CDate(mdlGProc.gf_ConvertDateToString(ddDay.SelectedValue, ddMonth.SelectedValue, ddYear.SelectedValue))
        Catch ex As ArgumentOutOfRangeException
            Return "Please choose a date that exists."
        End Try
        ' Positive for past dates: 10 days ago gives 10 against the back limit; 3 days ahead gives
        ' -3, so -iDays 3 meets the forward limit.
        Dim iDays As Long = DateDiff(DateInterval.Day, dEntryDate, Date.Today)
        If Session("giTEAdjustDateBeyondSystemSettings") = False Then
            If iDays > CInt(mdlGProc.gf_GetSettings(cnGlobal, "FRMTIMECARD_TEDATELIMIT", "365", False, "")) Then Return "Your security settings restrict you from recording a time entry that old."
            If -iDays > CInt(mdlGProc.gf_GetSettings(cnGlobal, "FRMTIMECARD_TEDATELIMITFORWARD", "365", False, "")) Then Return "Your security settings restrict you from recording a time entry that far in advance."
        End If
        If dEntryDate <= Session("gs_ClosingDate") Then Return "A time entry with a date prior to the closing date cannot be saved."

        Dim dtblActivity As DataTable = mdlGProc.gf_GetDataTable(cnGlobal, "SELECT ActivityDescription, ActivityBillable FROM Activity WHERE ActivityID = ?", 0, 0, 1, False, strActID)
        ' Without memo rights the posted memo is ignored and lsTE.Memo keeps what it held, loaded
        ' or not, before the required-memo check.
        If Session("giTEAllowMemo") = True Then lsTE.Memo = txtMemo.Text.Trim()
        If lsTE.Memo = "" AndAlso mdlGProc.gf_ExecuteQueryScalar("SELECT TEMemoRequired FROM Project WHERE ProjectID = ?", cnGlobal, strProjID) = "-1" Then Return "Memo is a required field."

        lsTE.ProjectID = strProjID
        lsTE.ActivityID = strActID
        lsTE.TEHours = decHours
        lsTE.TEDate = dEntryDate
        ' An editable description is stripped of control characters; otherwise the activity's own
        ' description is used.
        lsTE.Description = If(Session("gi_TEAllowDescriptionEdit") = True, mdlGProc.gf_CleanString(txtDescription.Text.Trim()), dtblActivity.Rows(0).Item("ActivityDescription").ToString())
        ' Without billable rights the activity decides: Val of "-1" or "1" is nonzero and makes
        ' the entry billable, "0" does not.
        lsTE.Billable = If(Session("giAllowBN_NB") = True, chkBillable.Checked, Val(dtblActivity.Rows(0).Item("ActivityBillable").ToString()) <> 0)
        lsTE.IsOverTime = Session("gi_TEAllow_OT") = True AndAlso chkOT.Checked
        If chkApproved.Enabled Then lsTE.Approved = chkApproved.Checked
        ' The employee row is fetched for the entry's EmployeeID: the logged-in user for a new
        ' entry, the stored employee for an edit.
        lsTE.EmployeeTable = mdlGProc.gf_GetDataTable(cnGlobal, "SELECT * FROM Employee WHERE EmployeeID = ?", 0, 0, 1, False, lsTE.EmployeeID)
        If If(bolIsNew, lsTE.InsertTimeEntry(), lsTE.UpdateTimeEntry()) Then Return ""
        Return lsTE.ReturnMessage
    End Function
End Class
