''' <summary>
''' Serves the mobile sign-in page. On first load it stores the settings file path, version text,
''' admin page link, data provider and catalog names in Session, then calls the culture and
''' globalization setup; a request with Action=Logout signs the current user out first. On login it
''' checks the ID, then the licence, the web-user status and the password in turn. After that it
''' loads security and display settings into Session, logs the logon and redirects to
''' mNavigator.aspx. The time-card and expense-log helpers run only after a successful logon,
''' because they read Session("gs_UserID"), Session("cnGlobal") and Session("gb_SecurityOn") as set
''' earlier in that chain.
''' </summary>
Public Class Mobile_Default
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Txt_Userid As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Txt_Passcode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents bn_login As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lsSettingIniPath As String

        ' This runs on every request, postbacks included, so Session("gs_SettingPath") is present
        ' before any handler reads settings. The ini file is looked up in a Setting folder under
        ' the parent of this page's folder.
        lsSettingIniPath = Server.MapPath("../") & "Setting\BQWEBIS2011.ini"
        Session("gs_SettingPath") = lsSettingIniPath

        If Not IsPostBack Then

            ' fp_logout ends with Response.Redirect(..., True), which ends the response, so the
            ' rest of this block doesn't run on a logout request.
            If Request("Action") = "Logout" Then
                fp_logout()
            End If

            'get file version
            Dim lsBQVersion As String = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
            If lsBQVersion Is Nothing Or lsBQVersion = "" Or lsBQVersion = "0.0.0.0" Then
                lsBQVersion = ff_GetSettings("APPSETTINGS", "AppVer", Session("gs_SettingPath"))
            End If
            lsBQVersion = "Version: " & lsBQVersion
            Session("ls_Version") = lsBQVersion
            Label1.Text = lsBQVersion
            Session("BQAppMode") = ff_GetSettings("APPSETTINGS", "BQAPPMODE", Session("gs_SettingPath"))



            Dim lsCurrentPath As String
            Dim lsReturnPath As String
            Dim lsReturnURL As String
            Dim lsCurrentURL As String

            ' Keeps everything before the last slash of the requested URL, which is the folder of
            ' this page, so the links built below point at that same folder.
            lsCurrentPath = Request.Url.OriginalString.Substring(0, Request.Url.OriginalString.LastIndexOf("/"))

            lsCurrentURL = lsCurrentPath & "/default.aspx"

            'ReturnURL=http://localhost/BQ/BQ.WebUI/DefaultLogin.aspx&ReturnPath=C:/Inetpub/wwwroot/BQ/Bq.WebUI
            lsReturnURL = "ReturnURL=" & lsCurrentURL

            ' This is the physical path of this page's folder with backslashes turned into forward
            ' slashes, passed to the admin startup page as its ReturnPath value.
            lsReturnPath = "ReturnPath=" & Server.MapPath(".").Replace("\", "/")

            ' The link is only stored here; the admin page receives both where to return to and
            ' the physical path as query values.
            Session("strAdminPage") = lsCurrentPath & "/Admin/frmStartupOptions.aspx?" & lsReturnURL & "&" & lsReturnPath

            Session("gs_DataProvider") = ff_GetSettings("APPSETTINGS", "DataProvider", System.Web.HttpContext.Current.Session("gs_SettingPath"))

            Session("DBName") = ff_GetSettings("APPSETTINGS", "DBName", System.Web.HttpContext.Current.Session("gs_SettingPath"))
            Session("gs_InitialCatalog") = ff_GetSettings("APPSETTINGS", "InitialCatalog", System.Web.HttpContext.Current.Session("gs_SettingPath"))

            gp_SetCultureSessions()
            gs_InitializeGlobalization()

        End If

    End Sub
    Protected Sub bn_login_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bn_login.Click
        ' The label is shown and cleared on every click so an old message doesn't survive a new
        ' attempt.
        lblStatus.Visible = True
        lblStatus.Text = ""

        If Txt_Userid.Text.Trim() = "" Then
            lblStatus.Text = "Status: Please enter a valid User ID."
        Else
            ' The check is case-insensitive and reads the trimmed ID as the checks below do, so any
            ' casing of SUPERVISOR is refused here.
            If Txt_Userid.Text.Trim().ToUpper = "SUPERVISOR" Then
                lblStatus.Text = "Status: Supervisor is not allowed to login. Enter a valid Wed Suite User ID."
            Else
                Session("gs_ClientIPAddress") = Request.UserHostName  'to get local host name to Log file
                ' Every later lookup in this handler and in the two security helpers goes through
                ' Session("cnGlobal"), which is closed again at the end if login does not finish.
                gp_cnGlobal(True)
                Session("ID") = Session.SessionID 'used by chart plots to fire clearsessioncharts 

                ' Reset before validation so a value left from earlier can't switch on the
                ' security loads; it stays False unless gp_SetSecuritySessionVariables sets it.
                Session("gb_SecurityOn") = False
                Dim lsStatus As String = ""
                Dim lsValidate As String = ""
                ' These are three nested checks: licence, then web-user, then password. A failing
                ' check skips the rest and falls through to the message logic below, where
                ' lsStatus and lsValidate are read.
                If gf_IsLicencedCopy(lsStatus, lsValidate) Then 'if application is registered
                    If gf_IsWebUser(Txt_Userid.Text.Trim(), lsValidate) Then
                        If gf_IsValidBQPassword(Txt_Userid.Text.Trim(), Txt_Passcode.Text.Trim(), lsValidate) Then
                            gp_SetSecuritySessionVariables()
                            ' With security off, these four permission loads are skipped.
                            If Session("gb_SecurityOn") = True Then
                                gp_GetMainSecurity(Session("gs_UserID").ToString())
                                gp_GetStandardReportsSecurity(Session("gs_UserID").ToString())
                                gp_getOtherUserSecurity(Session("gs_UserID").ToString())
                                gf_GetSystemSettingUserSecurity(Session("gs_UserID").ToString())
                            End If

                            gp_GetWebiSettings()

                            gp_SetDecFormat()
                            gp_GetCustomLabels()
                            gp_GetCustomActivities()

                            ' gf_UserLog is called in every case, and a failed LOGON entry is
                            ' overlooked when Session("InEvalMode") is True.
                            If gf_UserLog(Session("gs_UserID"), "LOGON") = True Or Session("InEvalMode") = True Then
                                ' The empty Catch means a failure writing the event log never
                                ' blocks the login.
                                Try
                                    WriteToEventLogFile(Session("gs_UserID").ToString(), "Login", "Logged In", Trim(Session("gs_CoName") & "") & " -- " & My.Request.PhysicalApplicationPath & " (" & Session("gs_UserID").ToString() & ")")
                                Catch ex As Exception
                                End Try
                                ' These two read Session("gs_UserID") and Session("gb_SecurityOn")
                                ' as set by the steps above, so they must stay after them and
                                ' before the redirect.
                                fp_GetTimeCardUserSecurity(Session("gs_UserID"))
                                fp_GetExpenseLogUserSecurity(Session("gs_UserID"))
                                ' Redirect with True ends the response, so nothing below runs
                                ' after a successful login.
                                Response.Redirect("mNavigator.aspx", True)
                            Else
                                lblStatus.Text = Session("gsMessage")
                                ' Clearing the ID and password leaves no identity in Session after
                                ' a refused logon; the message shown comes from
                                ' Session("gsMessage").
                                Session("gs_UserID") = ""
                                Session("gs_UserPassword") = ""
                            End If 
                        End If
                    End If
                End If

                ' This is reached only when login did not complete. The licence status takes
                ' precedence over the validation message; with neither, the logon message stays.
                lblStatus.Visible = True
                If lsStatus <> "" Then
                    lblStatus.Text = lsStatus
                ElseIf lsValidate <> "" Then
                    lblStatus.Text = lsValidate
                End If

                Try
                    ' Wrapped because Session("cnGlobal") may be missing or already unusable.
                    ' Closing it here keeps a failed attempt from holding the connection.
                    Session("cnGlobal").Close()
                Catch
                End Try
            End If
        End If

    End Sub

    Private Sub fp_logout()
        ' On Error Resume Next lets each step fail on its own, so a missing connection or export
        ' folder doesn't stop the session from being cleared.
        On Error Resume Next
        ' Logged before Session.Clear because it needs Session("gs_UserID"), as does the event log
        ' line below.
        gf_UserLog(Session("gs_UserID"), "LOGOFF")
        Dim connection As System.Data.OleDb.OleDbConnection = CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection)
        If Not connection Is Nothing Then
            If connection.State = Data.ConnectionState.Open Then
                connection.Close()
            End If
        End If
        ' Removes the per-session export folder and everything in it.
        If System.IO.Directory.Exists(CStr(Session("ExportFolder"))) Then
            System.IO.Directory.Delete(CStr(Session("ExportFolder")), True)
        End If
        WriteToEventLogFile(Session("gs_UserID").ToString(), "Login", "Logged Out", Trim(Session("gs_CoName") & "") & " -- " & My.Request.PhysicalApplicationPath & " (" & Session("gs_UserID").ToString() & ")")
        ' Clear empties the values at once, and Abandon ends the session so the next request
        ' starts a new one; the user then lands back on this page.
        Session.Clear()
        Session.Abandon()
        Me.MaintainScrollPositionOnPostBack = False
        Response.Redirect("Default.aspx", True)
    End Sub
    ''' <summary>
    ''' Sets the time-entry permission flags in Session. Every flag starts True, so SUPERVISOR, or a
    ''' user with security off, keeps full rights. With security on, each flag is cleared when its
    ''' slot in the time-entry security string is 0, and a second string (entity 31) can clear
    ''' gi_AllowProjectControl.
    ''' </summary>
    Private Sub fp_GetTimeCardUserSecurity(ByVal UID As String)
        Dim byApplicationSecurity() As Byte
        Dim byUserSecurity() As Byte
        Dim liIndex As Short
        Dim lsSecuritySetting As String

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
        Session("giTE_SkipEmployeeControl") = True

        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            Exit Sub
        End If


        ' There are 24 slots (0 to 23), and all start as 1, so a slot the string doesn't reach
        ' counts as allowed.
        ReDim byApplicationSecurity(23)
        For liIndex = 0 To byApplicationSecurity.Length - 1
            byApplicationSecurity(liIndex) = 1
        Next liIndex
        lsSecuritySetting = gf_GetSecuritySettings(BQClassLibrary.EntityType.TimeEntry, UID, Session("cnGlobal"), True)
        ' The string is pipe-separated with one character per field, and empty fields are filled
        ' with 1. Each Replace pass fills only non-overlapping pairs, so a run needs repeated
        ' passes: "|||" becomes "|1||", then "|1|1|".
        lsSecuritySetting = lsSecuritySetting.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        If Left(lsSecuritySetting, 1) = "|" Then
            ' Drops the leading pipe and the last character. For example, "|1|1|0|" has 7
            ' characters, and Mid from 2 for 5 gives "1|1|0".
            lsSecuritySetting = Mid(lsSecuritySetting, 2, lsSecuritySetting.Length - 2)
        End If
        Dim i As Short
        liIndex = 0
        ' Reads the characters at even positions into consecutive slots, so "1|1|0" gives slots 0,
        ' 1 and 2 the values 1, 1 and 0. An empty string skips the loop and leaves every slot at
        ' 1. A non-digit fails the conversion and leaves its slot at 1, and positions past the
        ' array end are caught and ignored.
        For i = 0 To Len(Trim(lsSecuritySetting)) - 1 Step 2
            Try
                byApplicationSecurity(liIndex) = 1

            Catch
            End Try
            Try
                byApplicationSecurity(liIndex) = CType(lsSecuritySetting.Substring(i, 1), Byte)
            Catch
            End Try

            liIndex += 1
        Next

        If Session("gb_SecurityOn") = True Then

            If byApplicationSecurity(0) = 0 Then
                Session("giAllowToUseTC") = False
            End If
            If byApplicationSecurity(1) = 0 Then
                Session("giTEAllowUpdate") = False
            End If
            If byApplicationSecurity(2) = 0 Then
                Session("giTEAllowDelete") = False
            End If
            If byApplicationSecurity(3) = 0 Then
                Session("giTEAllowAddNew") = False
            End If
            If byApplicationSecurity(4) = 0 Then
                Session("giTERUDNUrTEs") = False
            End If
            If byApplicationSecurity(6) = 0 Then
                Session("giAllowToApproveTEs") = False
            End If
            If byApplicationSecurity(7) = 0 Then
                Session("giAllowBN_NB") = False
            End If
            If byApplicationSecurity(9) = 0 Then
                Session("giTEAccesTopEval") = False
            End If
            If byApplicationSecurity(10) = 0 Then
                Session("giTEAllowPrint") = False
            End If

            If byApplicationSecurity(12) = 0 Then
                Session("giTEAdjustDateBeyondSystemSettings") = False
            End If
            If byApplicationSecurity(13) = 0 Then
                Session("gi_TEAllowBilledEdit") = False
            End If
            If byApplicationSecurity(14) = 0 Then
                Session("giTEAllowMemo") = False
            End If
            If byApplicationSecurity(15) = 0 Then
                Session("gi_TEShowBill_CostRates") = False
            End If

            If byApplicationSecurity(16) = 0 Then
                Session("gi_TEAllowPostedEdit") = False
            End If
            If byApplicationSecurity(17) = 0 Then
                Session("gi_TEAllowDescriptionEdit") = False
            End If
            If byApplicationSecurity(18) = 0 Then
                Session("gi_TEAllow_RUD_EmpMNGR") = False
            End If
            If byApplicationSecurity(19) = 0 Then
                Session("gi_TEAllow_OT") = False
            End If
            If byApplicationSecurity(21) = 0 Then
                Session("gi_TEAllowApproveOwnTime") = False
            End If

            'to allow number of users to add new TEs for other employees
            If gvi_NumOfPaidUsers < 5 Then
                Session("giTE_SkipEmployeeControl") = True
            Else
                Session("giTE_SkipEmployeeControl") = CBool(byApplicationSecurity(22)) 'security setting changed to skip employee control instead of allowing just to supervisor
            End If
        End If

        ' This second lookup (entity 31) is parsed the same way into 5 slots. Unlike the block
        ' above, it runs whether or not security is on.
        ReDim byUserSecurity(4)
        For liIndex = 0 To byUserSecurity.Length - 1
            byUserSecurity(liIndex) = 1
        Next liIndex
        lsSecuritySetting = gf_GetSecuritySettings(31, UID, Session("cnGlobal"), True)
        lsSecuritySetting = lsSecuritySetting.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        If Left(lsSecuritySetting, 1) = "|" Then
            lsSecuritySetting = Mid(lsSecuritySetting, 2, lsSecuritySetting.Length - 2)
        End If


        liIndex = 0
        For i = 0 To Len(Trim(lsSecuritySetting)) - 1 Step 2
            Try
                byUserSecurity(liIndex) = 1

            Catch
            End Try
            Try
                byUserSecurity(liIndex) = CType(lsSecuritySetting.Substring(i, 1), Byte)

            Catch
            End Try

            liIndex = liIndex + 1
        Next
        ' A 0 in either slot 0 or slot 1 clears gi_AllowProjectControl; this method never sets it
        ' to True.
        If byUserSecurity(0) = 0 Then
            Session("gi_AllowProjectControl") = False
        End If

        If byUserSecurity(1) = 0 Then
            Session("gi_AllowProjectControl") = False
        End If

    End Sub
    ''' <summary>
    ''' Follows the time-card pattern for expense-log flags, over 28 slots. giELAllowAdjustDate and
    ''' giELPostWhenEmpIsMgr start False, so SUPERVISOR and users with security off get them off,
    ''' while with security on, slots 13 and 5 set them either way.
    ''' </summary>
    Private Function fp_GetExpenseLogUserSecurity(ByVal UID As String) As Boolean
        Dim liCounter As Short
        Dim byApplicationSecurity() As Byte
        Dim liIndex As Short
        Dim lsSecuritySetting As String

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
        Session("giELAllowAdjustDate") = False
        Session("giELPostWhenEmpIsMgr") = False
        Session("gi_ELAllowDescriptionEdit") = True
        Session("gi_ELAllow_RUD_EmpMNGR") = True
        Session("gi_ELShowMarkup") = True
        Session("gi_ELShowChargeAmount") = True
        Session("gi_ELShowCostAmount") = True
        Session("gi_ELShowCost") = True
        Session("giEL_SkipEmployeeControl") = True

        If Session("gs_UserID").ToUpper = "SUPERVISOR" Then
            Exit Function
        End If

        ReDim byApplicationSecurity(27)
        For liIndex = 0 To byApplicationSecurity.Length - 1
            byApplicationSecurity(liIndex) = 1
        Next liIndex
        lsSecuritySetting = gf_GetSecuritySettings(BQClassLibrary.EntityType.ExpenseLog, UID, Session("cnGlobal"), True)
        lsSecuritySetting = lsSecuritySetting.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

        ' liIndex walks the even character positions while liCounter, starting at 0, picks the
        ' slot. Failed conversions and out-of-range slots leave the value at 1.
        For liIndex = 0 To Len(Trim(lsSecuritySetting)) - 1 Step 2
            Try
                byApplicationSecurity(liCounter) = 1

            Catch ex As Exception
            End Try
            Try
                byApplicationSecurity(liCounter) = CType(lsSecuritySetting.Substring(liIndex, 1), Byte)
            Catch ex As Exception

            End Try

            liCounter = liCounter + 1
        Next liIndex

        If Session("gb_SecurityOn") = True Then
            If byApplicationSecurity(0) = 0 Then Session("giAllowToUseEL") = False
            If byApplicationSecurity(1) = 0 Then Session("giELAllowUpdate") = False
            If byApplicationSecurity(2) = 0 Then Session("giELAllowDelete") = False
            If byApplicationSecurity(3) = 0 Then Session("giELAllowAddNew") = False
            If byApplicationSecurity(4) = 0 Then Session("giELReadAllEmpData") = False
            If byApplicationSecurity(5) = 0 Then Session("giELPostWhenEmpIsMgr") = False Else Session("giELPostWhenEmpIsMgr") = True
            If byApplicationSecurity(6) = 0 Then Session("giELAllowPost") = False

            If byApplicationSecurity(7) = 0 Then Session("giELAccesBillCol") = False
            If byApplicationSecurity(9) = 0 Then Session("giELAllowRemb") = False
            If byApplicationSecurity(10) = 0 Then Session("giELAllowMarkPaid") = False
            If byApplicationSecurity(12) = 0 Then Session("giELAccesTopEval") = False
            If byApplicationSecurity(13) = 0 Then
                Session("giELAllowAdjustDate") = False
            Else
                Session("giELAllowAdjustDate") = True
            End If
            If byApplicationSecurity(14) = 0 Then Session("gi_ELAllowBilledEdit") = False
            If byApplicationSecurity(15) = 0 Then Session("gi_ELAllowPostedEdit") = False
            If byApplicationSecurity(16) = 0 Then Session("giELAllowMemo") = False
            If byApplicationSecurity(17) = 0 Then Session("giELAllowPrint") = False
            If byApplicationSecurity(18) = 0 Then Session("gi_ELAllowDescriptionEdit") = False
            If byApplicationSecurity(19) = 0 Then Session("gi_ELAllow_RUD_EmpMNGR") = False
            ' Slots 23 to 26 must be exactly 1 to show markup, charge amount, cost amount and
            ' cost; a 0 or any other digit hides them.
            If byApplicationSecurity(23) = 1 Then Session("gi_ELShowMarkup") = True Else Session("gi_ELShowMarkup") = False
            If byApplicationSecurity(24) = 1 Then Session("gi_ELShowChargeAmount") = True Else Session("gi_ELShowChargeAmount") = False
            If byApplicationSecurity(25) = 1 Then Session("gi_ELShowCostAmount") = True Else Session("gi_ELShowCostAmount") = False
            If byApplicationSecurity(26) = 1 Then Session("gi_ELShowCost") = True Else Session("gi_ELShowCost") = False
            'to allow number of users to add new TEs for other employees
            If gvi_NumOfPaidUsers < 5 Then
                Session("giEL_SkipEmployeeControl") = True
            Else
                Session("giEL_SkipEmployeeControl") = CBool(byApplicationSecurity(22)) 'security setting changed to skip employee control instead of allowing just to supervisor
            End If
        End If

    End Function
 
End Class
