Imports System.Collections.Specialized
Imports BQClassLibrary
Imports Xunit

' The WebSuite login, logout and navigator, over HTTP.
Public Class WebSuiteLoginTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' Test database from the class fixture. xUnit builds a new instance of this class for each
    ''' test but passes the same fixture, so rows seeded here stay in place for every test in the
    ''' class.
    ''' </summary>
    Private ReadOnly db As StandIn

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' Seeds only when WebUsers is empty, so the rows go in once per fixture even though the
        ' constructor runs before each test.
        If db.Exec("SELECT COUNT(*) FROM WebUsers") = 0 Then
            db.Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName) VALUES ('EMP1', 'Jane', 'Smith');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP1', 'WS', '" & Encryption.EncryptData("demo") & "');" &
                    "INSERT INTO Settings (SettingName, SettingValue) VALUES ('LABEL_PROJECT', 'Job');")
        End If
    End Sub

    ''' <summary>
    ''' Opens Default.aspx first so that the posted login fields go back to that same page. The
    ''' first test expects correct credentials sent this way to stop at the registration message.
    ''' </summary>
    Private Function LoginPage(ByVal uid As String, ByVal pwd As String) As WebSession
        Dim web As New WebSession(db)
        web.Get("/Mobile/Default.aspx")
        web.Post(New NameValueCollection From {{"Txt_Userid", uid}, {"Txt_Passcode", pwd}, {"bn_login", "Login"}})
        Return web
    End Function

    <Fact>
    Public Sub Login_RefusesEmptyUsersSupervisorAndAnUnregisteredCopy()
        ' A user ID of a single space is refused as if it were empty, so the page trims the input
        ' before checking it.
        Assert.Equal("Status: Please enter a valid User ID.", LoginPage(" ", "x").Text("lblStatus"))
        Assert.StartsWith("Status: Supervisor is not allowed", LoginPage("SuperVisor", "x").Text("lblStatus"))
        ' The supervisor refusal holds whatever the case and with spaces around the name.
        Assert.StartsWith("Status: Supervisor is not allowed", LoginPage(" supervisor ", "x").Text("lblStatus"))
        Dim web = LoginPage("EMP1", "demo")
        Assert.Equal("/Mobile/Default.aspx", web.Url)
        Assert.Equal("Status: This copy of Web Suite is not registered. Please contact your administrator to register it.", web.Text("lblStatus"))
        Assert.StartsWith("Version: ", web.Text("Label1"))
    End Sub

    <Fact>
    Public Sub Login_BehindTheLicenceCheck_ReachesTheNavigatorOrRefusesAWrongPassword()
        Dim web As New WebSession(db)
        web.Login("EMP1", "wrong")
        Assert.StartsWith("Status: Invalid password.", web.Html)
        web.Login("EMP1", "demo")
        Assert.Equal("/Mobile/mNavigator.aspx", web.Url)
        Assert.Contains("Image6", web.Html)
        ' A successful login must leave at least one LOGON row for EMP1 in UserLog.
        Assert.True(CInt(db.Exec("SELECT COUNT(*) FROM UserLog WHERE UserID = 'EMP1' AND Action = 'LOGON'")) > 0)
    End Sub

    <Fact>
    Public Sub Logout_ClearsTheSessionAndWritesLogoff()
        Dim web As New WebSession(db)
        ' Logs in in HOST mode, so the check on the navigator after logout shows that the mode was
        ' dropped with the session.
        web.Login("EMP1", "demo", "HOST")
        web.Get("/Mobile/Default.aspx?Action=Logout")
        Assert.Equal("/Mobile/Default.aspx", web.Url)
        Assert.True(CInt(db.Exec("SELECT COUNT(*) FROM UserLog WHERE UserID = 'EMP1' AND Action = 'LOGOFF'")) > 0)
        Assert.Contains("Image6", web.Get("/Mobile/mNavigator.aspx"))   ' Session("Mode") is gone
    End Sub

    <Fact>
    Public Sub Navigator_HidesImage6InHostMode()
        Dim web As New WebSession(db)
        web.Login("EMP1", "demo", "HOST")
        Assert.Equal("/Mobile/mNavigator.aspx", web.Url)
        ' In HOST mode the navigator leaves out Image6 but still shows Image5.
        Assert.DoesNotContain("Image6", web.Html)
        Assert.Contains("Image5", web.Html)
    End Sub
End Class
