' Lets a signed-in user compose an internal message and save one MessageTable row per recipient,
' choosing either checked employees in gridEmployee or every member of an employee group. On first
' load, Page_Load sets the session permission flags, applies them, fills the recipient grid, group
' list and display options, then pre-fills the form for a forward or reply, or pre-checks
' recipients when opened from another screen. A file attached before sending is linked to a
' temporary GUID held in ViewState("Temp_MessageID"). On send, that link row is copied to each new
' message ID and the temporary row is deleted. Paired image-button and link-button handlers call
' the same send, close and attach code.
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Partial Class Message_MessageCompose
Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Session("ID") is compared with the live SessionID; a mismatch writes the timeout message
        ' and Response.End stops the rest of the page lifecycle, so no control is filled.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' Filling only on the first request lets gridEmployee keep its rows and the user's checked
        ' boxes across postbacks; binding again would discard the selections.
        If Page.IsPostBack = False Then
            'Get user security 
            fp_getUserSecurityMessage()

            'Implement Security Settings 
            fp_ImplementSecurities()

            'Fill drop down from employee
            fp_FillDropDown()

            'Get Forwared disply    
            If Request("ComposeType") <> Nothing Then
                ' Must run after fp_FillDropDown, because a reply looks for the original sender
                ' among the gridEmployee rows.
                fp_SetForwardReplySetting()
            End If

            'Check whether it opens from purchase order 
            If Request.Params("CalledFrm") <> Nothing Then
                cmdClose.Visible = True
                lnkClose.Visible = True
                ' Also depends on the grid already being bound, since it checks boxes in existing
                ' rows.
                fp_SelectMultipleEmployee()
            Else
                lnkClose.Visible = False
                cmdClose.Visible = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Group mode switches the inputs: the recipient box and Image1 are disabled and the group list
    ''' is enabled. ff_SendMessage picks its path from radioEmployee.Checked, not from this radio.
    ''' </summary>
    Protected Sub radioEmployeeGroup_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioEmployeeGroup.CheckedChanged
        If radioEmployeeGroup.Checked = True Then
            txtEmployeeIDS.Enabled = False
            Image1.Enabled = False
            ddEmployeeGroup.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Switching back to individual recipients queries and binds the grid again, which clears any
    ''' boxes checked earlier.
    ''' </summary>
    Protected Sub radioEmployee_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radioEmployee.CheckedChanged
        If radioEmployee.Checked = True Then
            Dim lds_Table As DataTable = Nothing
            Dim lds_Row As DataRow = Nothing

            Dim strSQL As String = ""
            ' HOST mode lists every active employee. Otherwise the UNION lists active employees
            ' with BQUser=0 who have a WebUsers row whose Misc1 starts with WS, plus every active
            ' employee with BQUser=-1, and UNION drops duplicate IDs.
            If Session("Mode") = "HOST" Then 'only list  active employee 
                strSQL = "SELECT Employee.EmployeeID "
                strSQL += " FROM Employee "
                strSQL += " WHERE Employee.Status='Active' ORDER BY Employee.EmployeeID;"

                lds_Table = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), strSQL, 1, 30, CInt(Session("MaximumRecords")), True)

                lds_Row = lds_Table.NewRow()
            Else
                strSQL = "SELECT Employee.EmployeeID "
                strSQL += " FROM Employee  INNER JOIN (SELECT DISTINCT (EmployeeID) FROM WebUsers WHERE Misc1 LIKE 'WS%') WebUsers  ON Employee.EmployeeID = WebUsers.EmployeeID "
                strSQL += " WHERE Employee.Status='Active' AND Employee.BQUser=0 "
                strSQL += " UNION SELECT Employee.EmployeeID "
                strSQL += " FROM Employee "
                strSQL += " WHERE Employee.Status='Active' AND Employee.BQUser=-1 ORDER BY Employee.EmployeeID;"

                lds_Table = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), strSQL, 1, 30, CInt(Session("MaximumRecords")), True)

                lds_Row = lds_Table.NewRow()
                lds_Row(0) = "SUPERVISOR"
                ' InsertAt 0 puts SUPERVISOR above the sorted IDs, but only in the non-HOST list.
                lds_Table.Rows.InsertAt(lds_Row, 0)
            End If


            gridEmployee.DataSource = lds_Table
            gridEmployee.DataBind()
            txtEmployeeIDS.Enabled = True
            Image1.Enabled = True
            ddEmployeeGroup.Enabled = False
           
        End If
    End Sub

    Protected Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSend.Click
        ff_SendMessage()
    End Sub

    Protected Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
        Dim ls_MsgFrm As String

        ' CalledFrm exists whenever this runs, because Page_Load shows the close controls only
        ' when it is present. Upper-casing makes "po" match "PO", and an unmatched value writes no
        ' script.
        ls_MsgFrm = Request.Params("CalledFrm").ToUpper
        Select Case ls_MsgFrm
            Case "PO" 'purchase order 
                ' The script changes the parent frame's location, so the whole main frame reloads
                ' on the calling screen instead of just this compose frame.
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>javascript:parent.location.href='../wbFrmMain.aspx?pageLink=PurchaseOrder/PurchaseOrder.aspx&currentTabStrip=ts_accounting&pagetitle=Purchase Order&currentBtn=btnaccounting&currentTabButton=tab_purchaseorder';</SCRIPT>")
            Case "VB"  'vendor bills
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>javascript:parent.location.href='../wbFrmMain.aspx?pageLink=VendorBills/frmVendorBills.aspx&currentTabStrip=ts_accounting&pagetitle=Vendor Bill&currentBtn=btnaccounting&currentTabButton=tab_vendorbill';</SCRIPT>")
            Case "PTOREVIEW" 'PTO Review
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>javascript:parent.location.href='../wbFrmMain.aspx?pageLink=PTO/PTOReview.aspx&currentTabStrip=ts_time&pagetitle=PTO Review&currentBtn=btntime&currentTabButton=tab_ptoreview';</SCRIPT>")
        End Select
    End Sub
    ''' <summary>
    ''' Mirrors cmdClose_Click for the link control; the two Select Case blocks must be kept in
    ''' step.
    ''' </summary>
    Protected Sub lnkClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        Dim ls_MsgFrm As String

        ls_MsgFrm = Request.Params("CalledFrm").ToUpper
        Select Case ls_MsgFrm
            Case "PO" 'purchase order 
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>javascript:parent.location.href='../wbFrmMain.aspx?pageLink=PurchaseOrder/PurchaseOrder.aspx&currentTabStrip=ts_accounting&pagetitle=Purchase Order&currentBtn=btnaccounting&currentTabButton=tab_purchaseorder';</SCRIPT>")
            Case "VB"  'vendor bills
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>javascript:parent.location.href='../wbFrmMain.aspx?pageLink=VendorBills/frmVendorBills.aspx&currentTabStrip=ts_accounting&pagetitle=Vendor Bill&currentBtn=btnaccounting&currentTabButton=tab_vendorbill';</SCRIPT>")
            Case "PTOREVIEW" 'PTO Review
                Response.Write("<SCRIPT LANGUAGE=JAVASCRIPT>javascript:parent.location.href='../wbFrmMain.aspx?pageLink=PTO/PTOReview.aspx&currentTabStrip=ts_time&pagetitle=PTO Review&currentBtn=btntime&currentTabButton=tab_ptoreview';</SCRIPT>")
        End Select
    End Sub

    Protected Sub lnkSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSend.Click
        ff_SendMessage()
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        ' Added in PreRender so every response, postbacks included, calls the client function
        ' CleanString when the message box loses focus.
        txtMessage.Attributes.Add("onblur", "javascript:CleanString(this);")
    End Sub

    Protected Sub lnkLinkFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkLinkFile.Click
        ' Passing Nothing is harmless because cmdLinkFile_Click reads neither argument.
        cmdLinkFile_Click(Nothing, Nothing)
    End Sub

    Protected Sub cmdLinkFile_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdLinkFile.Click
        ' File may have been tied to a blank record, so assign a new value
        ' these files will then be linked a file during the save event
        If ViewState("Temp_MessageID") Is Nothing Then
            ' The GUID is made once and kept in ViewState, so repeated uploads on this page share
            ' one ID that ff_SendMessage later looks up in LinkedFiles.
            ViewState("Temp_MessageID") = Guid.NewGuid
        End If

        Dim ls_Script As String
        ' The upload window gets the temporary ID plus Type=16, which is the EntryType that
        ' ff_SendMessage writes on the copied link rows.
        ls_Script = "<script language=Javascript> var Wnd=window.open('../FileAttach/UploadFile.aspx?ID=" + ViewState("Temp_MessageID").ToString
        ls_Script = ls_Script + "&Type=16'" 'type 16 represent message
        If ViewState("Temp_MessageID").ToString <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(Message_MessageCompose), "MyWin", ls_Script + ",'FileAttach','status=0,top=200,left=300,toolbar=0,height=430,scrollbars=1,resizable=1, width=630');Wnd.focus()</script>")
        End If
    End Sub
#Region "User Define"
    ''' <summary>
    ''' Builds every list the form needs and resets the recipient text and CountHiddenField to "0".
    ''' It runs on first load and again in ff_SendMessage's Finally block, so it also serves as the
    ''' form reset after a send.
    ''' </summary>
    Private Sub fp_FillDropDown()
        Dim lds_Table As DataTable = Nothing
        Dim lds_Row As DataRow = Nothing

        Try
            Dim li_ID As Object
            Dim strSQL As String = ""
            If Session("Mode") = "HOST" Then 'only list  active employee 
                strSQL = "SELECT Employee.EmployeeID "
                strSQL += " FROM Employee "
                strSQL += " WHERE Employee.Status='Active' ORDER BY Employee.EmployeeID;"

                lds_Table = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), strSQL, 1, 30, CInt(Session("MaximumRecords")), True)

                lds_Row = lds_Table.NewRow()
            Else
                strSQL = "SELECT Employee.EmployeeID "
                strSQL += " FROM Employee INNER JOIN (SELECT DISTINCT (EmployeeID) FROM WebUsers WHERE Misc1 LIKE 'WS%') WebUsers  ON Employee.EmployeeID = WebUsers.EmployeeID "
                strSQL += " WHERE Employee.Status='Active' AND Employee.BQUser=0 "
                strSQL += " UNION SELECT Employee.EmployeeID "
                strSQL += " FROM Employee "
                strSQL += " WHERE Employee.Status='Active' AND Employee.BQUser=-1 ORDER BY Employee.EmployeeID;"

                lds_Table = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), strSQL, 1, 30, CInt(Session("MaximumRecords")), True)

                lds_Row = lds_Table.NewRow()
                lds_Row(0) = "SUPERVISOR"
                lds_Table.Rows.InsertAt(lds_Row, 0)
            End If

            gridEmployee.DataSource = lds_Table
            gridEmployee.DataBind()
            txtEmployeeIDS.Text = "Select recipient(s)"
            CountHiddenField.Value = "0"

            'text to value

            lds_Table = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), "SELECT EmployeeGroup.EGID,EmployeeGroup.EGName FROM EmployeeGroup WHERE isInactive<>-1 ORDER BY EmployeeGroup.EGID;", 1, 30, CInt(Session("MaximumRecords")), True)

            ddEmployeeGroup.DataValueField = "EGID"
            ' The list shows and posts the EGID itself, and ff_SendMessage passes
            ' ddEmployeeGroup.Text, the selected value, straight in as the group ID parameter.
            ddEmployeeGroup.DataTextField = "EGID"
            ddEmployeeGroup.DataSource = lds_Table
            ddEmployeeGroup.DataBind()
            'Check unread message
            li_ID = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM MessageTable WHERE MessageTo='" & Session("gs_UserID") & "' AND MessageReaded=0 AND DeleteStatus <> 2;", CType(Session("cnGlobal"), OleDbConnection))
            ' Unread means MessageReaded=0 and not DeleteStatus 2. For example, 3 such rows give
            ' "Inbox (3)", while a count of 0 leaves plain "Inbox".
            lnkInbox.Text = "Inbox" & IIf(li_ID = "" Or li_ID = 0, "", " (" & li_ID & ")")


            'Fill Dispaly Option 
            ddDiplayOption.Items.Clear()
            ' Each item's position is saved as MessageAction by ff_SendMessage, so item order is
            ' part of the stored data: 0 is "Does Billing" and 6 is "Logs in". Inserting an item
            ' earlier would shift every later code.
            ddDiplayOption.Items.Add("Does Billing") '"0"
            ddDiplayOption.Items.Add("Uses Payment Screen")
            ddDiplayOption.Items.Add("Runs Reports")
            ddDiplayOption.Items.Add("Records Time")
            ddDiplayOption.Items.Add("Records Expenses")
            ddDiplayOption.Items.Add("Opens Any Master Record")
            ddDiplayOption.Items.Add("Logs in") '6


            ' These two items take indexes 7 and 8 and use the custom screen labels kept in the
            ' session.
            ddDiplayOption.Items.Add("Uses " & Session("VNDRCustonLabel") & " Bill Screen")
            ddDiplayOption.Items.Add("Uses " & Session("PurchaseOrder_CustomLabel") & " Screen")

            ' Index 6, "Logs in", is the default action for a new message.
            ddDiplayOption.SelectedIndex = 6


            'Company Plan
            If (gvi_NumOfPaidUsers >= 5) Then
                ' Indexes 9 and 10 exist only when gvi_NumOfPaidUsers is 5 or more.
                ddDiplayOption.Items.Add("Opens Reviewer Screen")
                ddDiplayOption.Items.Add("Uses Personal Time Off")
            End If
        Catch lobj_Err As Exception
        Finally
            lds_Table.Dispose()
            lds_Row = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Session("pSubmittedBy") holds comma-separated employee IDs set by the calling screen; each
    ''' is matched against the trimmed grid text without regard to case.
    ''' </summary>
    Private Sub fp_SelectMultipleEmployee()
        Dim li_CountSelected As Integer
        Dim li_row As Integer

        li_CountSelected = 0
        Dim ls_ListEmployee() As String

        If Session("pSubmittedBy") <> Nothing Then
            ls_ListEmployee = Split(Session("pSubmittedBy"), ",")
            For li_loop As Integer = 0 To ls_ListEmployee.Length - 1
                For li_row = 0 To gridEmployee.Items.Count - 1
                    If gridEmployee.Items(li_row).Cells(1).Text.Trim().ToUpper = ls_ListEmployee(li_loop).ToUpper Then
                        If CType(gridEmployee.Items(li_row).Cells(1).FindControl("chkSelect"), CheckBox).Checked = False Then
                            ' Only boxes that were not already checked are counted, so a repeated
                            ' ID counts once: "ann,BOB,ann" checks two rows and shows "2
                            ' Selected".
                            li_CountSelected = li_CountSelected + 1
                        End If
                        CType(gridEmployee.Items(li_row).Cells(1).FindControl("chkSelect"), CheckBox).Checked = True
                        Exit For
                    End If
                Next
            Next

            If (li_CountSelected <> 0) Then
                ' When nothing matches, the text keeps the "Select recipient(s)" prompt set by
                ' fp_FillDropDown.
                txtEmployeeIDS.Text = CStr(li_CountSelected) & " Selected"
            End If

            ' Cleared after use so a later compose does not pre-check the same recipients.
            Session("pSubmittedBy") = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The quoted text comes from the posted txtMessage field of the page that opened this one.
    ''' Three blank lines, a Fw: or Re: header and a dash rule are placed in front of it, leaving
    ''' room for the new text above.
    ''' </summary>
    Private Sub fp_SetForwardReplySetting()
        Dim li_loop As Integer

        If Request("ComposeType").ToUpper = "FORWARD" Then
            txtMessage.Text = System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine + "Fw:" + System.Environment.NewLine + "-------------------------------------" + System.Environment.NewLine + Request.Form("txtMessage")
        ElseIf Request("ComposeType").ToUpper = "REPLY" Then
            txtMessage.Text = System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine + "Re:" + System.Environment.NewLine + "-------------------------------------" + System.Environment.NewLine + Request.Form("txtMessage")

            'Check Employee Check Box
            For li_loop = 0 To gridEmployee.Items.Count - 1
                ' A reply pre-checks the original sender from the posted txtFromID field, while a
                ' forward leaves every recipient unchecked.
                If gridEmployee.Items(li_loop).Cells(1).Text.Trim().ToUpper = Request.Form("txtFromID").ToUpper Then
                    CType(gridEmployee.Items(li_loop).Cells(1).FindControl("chkSelect"), CheckBox).Checked = True
                    txtEmployeeIDS.Text = "1 Selected"
                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns True after the message rows are written. Validation failures return False early and
    ''' keep the typed text, while any failure inside the main Try block is swallowed and also ends
    ''' in False.
    ''' </summary>
    Private Function ff_SendMessage() As Boolean
        Dim li_count As Integer
        Dim lsb_sql As New StringBuilder
        Dim ls_sql As String = ""
        Dim lb_BHaveRecipient As Boolean = False

        ' Checked again on the server, so a send is refused even if the disabled buttons are
        ' bypassed.
        If Session("giMS_AllowSend") = False Then
            Return False
        End If

        If txtMessage.Text.Trim() = "" Then
            Response.Write("<script language=javascript>alert('Cannot send a blank message');</script>")
            Return False
        End If

        If radioEmployee.Checked Then
            Dim idxBox As Integer = 0
            li_count = 0
            For idxBox = 0 To gridEmployee.Items.Count - 1
                If CType(gridEmployee.Items(idxBox).Cells(1).FindControl("chkSelect"), CheckBox).Checked Then
                    ' Builds a list with a trailing comma, e.g. "ANN,BOB,", which is trimmed
                    ' further down.
                    lsb_sql.Append(gridEmployee.Items(idxBox).Cells(1).Text.Trim() + ",")
                    li_count = li_count + 1
                End If
            Next

            If li_count < 1 Then
                Response.Write("<script language=javascript>alert('Please select a Recipient from the drop down');</script>")
                Return False
            End If

            lb_BHaveRecipient = True

        Else
            If ddEmployeeGroup.Text.Trim = "" Then
                Response.Write("<script language=javascript>alert('Please select the Recipient Group from the drop down');</script>")
                Return False
            End If

            Dim lcmd_Command As OleDbCommand = Nothing
            Dim lreader As OleDbDataReader = Nothing
            ' Group recipients are members with a WebUsers row whose Misc1 starts with WS, plus
            ' members with BQUser=-1. UNION removes anyone found by both branches.
            ls_sql = "SELECT WebUsers.EmployeeID FROM WebUsers INNER JOIN (EmployeeGroup INNER JOIN EmployeeGroupDetail ON EmployeeGroup.EGID = EmployeeGroupDetail.EGID) ON WebUsers.EmployeeID = EmployeeGroupDetail.EmployeeID WHERE WebUsers.Misc1 LIKE 'WS%' AND EmployeeGroup.EGID=? "
            ls_sql = ls_sql + "UNION SELECT Employee.EmployeeID FROM Employee INNER JOIN (EmployeeGroup INNER JOIN EmployeeGroupDetail ON EmployeeGroup.EGID = EmployeeGroupDetail.EGID) ON Employee.EmployeeID = EmployeeGroupDetail.EmployeeID WHERE EmployeeGroup.EGID=? AND Employee.BQUser=-1;"

            lcmd_Command = New OleDbCommand(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
            ' OleDb binds the ? markers by position, so the parameter names have no effect and
            ' both markers get the same EGID.
            lcmd_Command.Parameters.AddWithValue("@EGID1", ddEmployeeGroup.Text.Trim)
            lcmd_Command.Parameters.AddWithValue("@EGID2", ddEmployeeGroup.Text.Trim)
            lreader = lcmd_Command.ExecuteReader

            ' An empty group leaves the list blank, so the method falls through to return False
            ' without showing an alert.
            lb_BHaveRecipient = lreader.HasRows

            While lreader.Read
                lsb_sql.Append(lreader("EmployeeID") & ",")
            End While

            lreader.Close()
            lcmd_Command.Dispose()
        End If

        ls_sql = lsb_sql.ToString
        If (ls_sql.Trim() <> "") Then
            ' Cutting at the last comma turns "ANN,BOB," into "ANN,BOB", which splits into one
            ' entry per recipient.
            ls_sql = ls_sql.Substring(0, ls_sql.LastIndexOf(","))
            Dim arr As String() = ls_sql.Split(New Char() {","c})
            If arr.Length > 0 Then
                ' WHERE 1=2 returns no rows, only the table schema, which is enough for the
                ' command builder to generate the INSERT used by Update.
                Dim lda_Adapter As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM MessageTable WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                Dim lcmb_CommandBuilder As OleDbCommandBuilder = New OleDbCommandBuilder(lda_Adapter)
                Dim lds_Table As DataTable = New DataTable()
                Dim lds_RowAttach As DataRow = Nothing
                Dim lds_TableAttach As DataTable = New DataTable
                Dim lds_Row As DataRow = Nothing
                Dim li_Idx As Integer
                Dim ls_MessageID As Guid
                Dim ls_MessageFilePath As String
                lda_Adapter.Fill(lds_Table)

                'Files to be assigned to the the new Record ID
                If Not ViewState("Temp_MessageID") Is Nothing Then
                    ' Finds the link row saved by UploadFile.aspx under the temporary ID; only the
                    ' first matching row is carried forward.
                    lds_TableAttach = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT * FROM LinkedFiles WHERE LinkedRecordID = " + gf_AppendSQLInsertString(ViewState("Temp_MessageID").ToString, "GUID", Session("gs_DataProvider")) & ";")
                    If lds_TableAttach.Rows.Count > 0 Then
                        lds_RowAttach = lds_TableAttach.Rows(0)
                        ' The ID is swapped for the text "True" as a flag that lds_RowAttach holds
                        ' a row. If no row was found, the GUID stays and the checks against "True"
                        ' below fail.
                        ViewState("Temp_MessageID") = "True"

                    End If
                End If

                Try
                    For li_Idx = 0 To arr.Length - 1
                        lds_Row = lds_Table.NewRow
                        ' A fresh GUID per recipient gives each recipient a separate message row
                        ' and a separate copy of the file link.
                        ls_MessageID = Guid.NewGuid()

                        lds_Row("MessageID") = ls_MessageID
                        ' Both MessageDate and LastUpdated are stored in UTC.
                        lds_Row("MessageDate") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        lds_Row("MessageFrom") = Session("gs_UserID")
                        lds_Row("MessageTo") = arr(li_Idx)
                        lds_Row("MessageAction") = ddDiplayOption.SelectedIndex
                        lds_Row("MessageReaded") = 0
                        lds_Row("Message") = txtMessage.Text
                        lds_Row("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                        lds_Row("DeleteStatus") = 0

                        If Not ViewState("Temp_MessageID") Is Nothing AndAlso ViewState("Temp_MessageID").ToString = "True" Then

                            ' Errors while copying the link are swallowed, so the message row is
                            ' still added without it.
                            Try
                                lds_Row("HasLinkedFiles") = -1
                                ls_MessageFilePath = ""
                                ls_MessageFilePath = "INSERT INTO LinkedFiles (LinkedFileID,LinkedRecordID,EntryType,FileURL,Description,LastUpdated,EmployeeID) "
                                ls_MessageFilePath += "VALUES ("
                                ls_MessageFilePath += gf_AppendSQLInsertString(Guid.NewGuid().ToString(), "GUID", Session("gs_DataProvider")) & ","  'LinkedFileID 
                                ls_MessageFilePath += gf_AppendSQLInsertString(ls_MessageID.ToString(), "GUID", Session("gs_DataProvider")) & ","  'Link new record ID 
                                ' Entry type 16 must match the Type passed to UploadFile.aspx when
                                ' the file was first attached.
                                ls_MessageFilePath += gf_AppendSQLInsertString("16", "Number", Session("gs_DataProvider")) & "," 'Entry type

                                ' The copied row keeps the original upload's FileURL, Description,
                                ' LastUpdated and uploader EmployeeID; only the IDs are new.
                                ls_MessageFilePath += gf_AppendSQLInsertString(lds_RowAttach("FileURL"), "String", Session("gs_DataProvider")) & "," 'FileURL
                                ls_MessageFilePath += gf_AppendSQLInsertString(lds_RowAttach("Description"), "String", Session("gs_DataProvider")) & "," 'Description
                                ls_MessageFilePath += gf_AppendSQLInsertString(MakeUSDATE(CDate(lds_RowAttach("LastUpdated")), True), "Date", Session("gs_DataProvider")) & "," 'lastupdated = last updated
                                ls_MessageFilePath += gf_AppendSQLInsertString(lds_RowAttach("EmployeeID"), "String", Session("gs_DataProvider")) 'EmployeeID
                                ls_MessageFilePath += ");"

                                ' The link rows are inserted at once, before lda_Adapter.Update
                                ' writes the message rows that point to them.
                                gf_ExecuteQuery(CType(Session("CnGlobal"), OleDbConnection), ls_MessageFilePath)
                            Catch ex As Exception

                            End Try

                        End If

                        lds_Table.Rows.Add(lds_Row)

                    Next

                    If Not ViewState("Temp_MessageID") Is Nothing AndAlso ViewState("Temp_MessageID").ToString = "True" Then
                        ' When every recipient has its own copy, the temporary link row is removed
                        ' by its LinkedFileID.
                        Dim sql As String = "DELETE FROM LinkedFiles WHERE LinkedFileID =" + gf_AppendSQLInsertString((lds_RowAttach("LinkedFileID").ToString), "GUID", Session("gs_DataProvider")) & ";"
                        gf_ExecuteQuery(CType(Session("CnGlobal"), OleDbConnection), sql)
                    End If
                    ' Cleared so the next attachment on this page starts with a new temporary
                    ' GUID.
                    ViewState("Temp_MessageID") = Nothing


                    ' One Update call inserts every new row added to lds_Table in the loop.
                    lda_Adapter.Update(lds_Table)
                    If lb_BHaveRecipient Then
                        Page.ClientScript.RegisterClientScriptBlock(GetType(Message_MessageCompose), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Message sent successfully.'); </script>")
                    End If
                    Return True
                Catch lobj_Err As Exception

                Finally
                    ' The Finally block runs on success and on a swallowed failure alike. It
                    ' clears the text and calls fp_FillDropDown, which rebinds the grid
                    ' (unchecking everyone) and refreshes the Inbox count.
                    lda_Adapter.Dispose()
                    lds_Table.Dispose()
                    lcmb_CommandBuilder.Dispose()

                    txtMessage.Text = ""
                    fp_FillDropDown()
                End Try
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the flags set by fp_getUserSecurityMessage, so it must be called after it. Without
    ''' read permission the page writes the permission message and ends; without send permission
    ''' both send controls are disabled.
    ''' </summary>
    Private Sub fp_ImplementSecurities()
        If Session("giMS_AllowRead") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        If Session("giMS_AllowSend") = False Then
            cmdSend.Enabled = False
            lnkSend.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Every flag starts as True and every permission byte as 1, so a missing or unreadable setting
    ''' grants access.
    ''' </summary>
    Private Function fp_getUserSecurityMessage() As Boolean
        Dim li As Short
        Dim lb_Count As Short
        Dim lbytPermision(3) As Byte
        Dim ls_SecuritySettings As String

        Session("giMS_AllowRead") = True
        Session("giMS_AllowSend") = True
        Session("giMS_AllowDelete") = True

        For lb_Count = 0 To 3
            lbytPermision(lb_Count) = 1
        Next

        'Default Security for a user is ON
        ls_SecuritySettings = gf_GetSecuritySettings(37, Session("gs_UserID"), CType(Session("cnGlobal"), OleDbConnection), True)
        ' Empty fields become 1. Replace does not overlap its matches, so runs of delimiters need
        ' several passes: "0|||1" becomes "0|1||1" and then "0|1|1|1".
        ls_SecuritySettings = ls_SecuritySettings.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        li = 0
        ' Stepping by 2 reads one character per field: "0|1|1|1" gives 0,1,1,1. A fifth field
        ' overflows the four-byte array and a non-digit fails conversion; both errors are caught,
        ' keeping the default of 1.
        For lb_Count = 0 To Len(Trim(ls_SecuritySettings)) - 1 Step 2
            Try
                lbytPermision(li) = ls_SecuritySettings.Substring(lb_Count, 1) 'Get Permission from Security Settings
            Catch
            End Try
            li = li + 1
        Next

        ' The settings matter only when security is on and the user is not SUPERVISOR. Position 0
        ' controls read, 1 controls send and 2 controls delete.
        If Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            'SECURITY SETTING: View  = 1, Read = 2, Write = 3, Delete = 4
            If lbytPermision(0) = 0 Then
                Session("giMS_AllowRead") = False
            End If
            If lbytPermision(1) = 0 Then
                Session("giMS_AllowSend") = False
            End If
            If lbytPermision(2) = 0 Then
                Session("giMS_AllowDelete") = False
            End If
        End If

    End Function

#End Region

End Class
