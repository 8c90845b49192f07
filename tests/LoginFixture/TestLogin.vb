Imports System.Reflection
Imports WebSuite

' Test fixture: the login page's own steps after gf_IsLicencedCopy, for the user and password of the query
' string, then the navigator. Mode=HOST sets the application mode the way a hosted settings file would; ProjectID
' and ProjectName are kept in the session the way the page that opens the project history keeps them.
Public Class TestLogin
    Inherits Mobile_Default

    Private Sub TestLogin_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim uid As String = Request("uid"), lsValidate As String = ""
        Session("gs_ClientIPAddress") = Request.UserHostName
        gp_cnGlobal(True)
        Session("ID") = Session.SessionID
        Session("gb_SecurityOn") = False
        If Not (gf_IsWebUser(uid, lsValidate) AndAlso gf_IsValidBQPassword(uid, Request("pwd"), lsValidate)) Then
            Response.Write(lsValidate)
            Return
        End If
        gp_SetSecuritySessionVariables()
        If Session("gb_SecurityOn") = True Then
            gp_GetMainSecurity(uid)
            gp_GetStandardReportsSecurity(uid)
            gp_getOtherUserSecurity(uid)
            gf_GetSystemSettingUserSecurity(uid)
        End If
        gp_GetWebiSettings()
        gp_SetDecFormat()
        gp_GetCustomLabels()
        gp_GetCustomActivities()
        gf_UserLog(uid, "LOGON")
        WriteToEventLogFile(uid, "Login", "Logged In", "test fixture")
        For Each lsStep As String In {"fp_GetTimeCardUserSecurity", "fp_GetExpenseLogUserSecurity"}
            GetType(Mobile_Default).GetMethod(lsStep, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Me, New Object() {uid})
        Next
        If Request("Mode") <> "" Then Session("Mode") = Request("Mode")
        If Request("ProjectID") <> "" Then Session("ProjectID") = Request("ProjectID") : Session("ProjectName") = Request("ProjectName")
        Response.Redirect("mNavigator.aspx", True)
    End Sub
End Class
