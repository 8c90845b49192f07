Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports BQClassLibrary
Imports Xunit

' Adding and editing a time entry on mAddEditTE.aspx, over HTTP, behind the licence check.
Public Class WebSuiteTimeEntryTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' Time entry seeded for EMP2 with bill status P; the test expects it to be refused as billed.
    ''' </summary>
    Private Const BilledTE As String = "30000000-0000-0000-0000-000000000001"
    Private ReadOnly db As StandIn

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' Seeds once per fixture; the constructor runs before each test, and later runs find
        ' WebUsers filled.
        If db.Exec("SELECT COUNT(*) FROM WebUsers") = 0 Then
            Dim pwd = Encryption.EncryptData("demo")
            ' EMP1's bill rate of 80 is what the saved entry must carry. Security is switched on,
            ' and only EMP2 gets a type 8 setting string; the add-permission refusal in the
            ' security test rests on that string.
            db.Exec("INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP1', 'WS', '" & pwd & "'), ('EMP2', 'WS', '" & pwd & "');" &
                    "INSERT INTO Employee (EmployeeID, EmpBillRate) VALUES ('EMP1', 80), ('EMP2', 90);" &
                    "INSERT INTO Settings (SettingName, SettingValue) VALUES ('SECURITY_ON', '1');" &
                    "INSERT INTO SecuritySettings (EmployeeID, SecurityType, SecuritySetting) VALUES ('EMP2', 8, '1|1|1|0|1|1|1|1|1|1|1|1|1|0');" &
                    "INSERT INTO Project (ProjectID, ProjectName, TEMemoRequired) VALUES ('P1', 'Alpha', 0);" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, IsInActive) VALUES ('DESIGN', 'Design', -1, 0);" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, TEHours, TEBillStatus) VALUES ('" & BilledTE & "', 'EMP2', 'P1', 'DESIGN', '" & Date.Today.ToString("yyyy-MM-dd") & "', 1, 'P');")
        End If
    End Sub

    ' Chooses the project, then saves the form with these hours (on this day and month, or today).
    Private Shared Sub Save(ByVal web As WebSession, ByVal hours As String, Optional ByVal day As String = Nothing, Optional ByVal month As String = Nothing)
        ' The project option's value starts with "P1 |. ". Choosing it posts back before the
        ' activity option is read, so the activity is taken from the page as refreshed for that
        ' project.
        Dim project = Regex.Match(web.Html, "value=""(P1 \|\. [^""]*)""").Groups(1).Value
        web.Choose("ddProjID", project)
        Dim activity = Regex.Match(web.Html, "value=""(DESIGN \|\. [^""]*)""").Groups(1).Value
        ' The month is sent as an invariant abbreviated name such as "Feb". Day and month default
        ' to today, and the year is always the current one.
        web.Post(New NameValueCollection From {{"ddProjID", project}, {"ddActID", activity}, {"ddMonth", If(month, Date.Today.ToString("MMM", Globalization.CultureInfo.InvariantCulture))},
                                                {"ddDay", If(day, Date.Today.Day.ToString())}, {"ddYear", Date.Today.Year.ToString()}, {"txtHours", hours}, {"txtDescription", "Mock-ups"},
                                                {"chkBillable", "on"}, {"cmdSave", "Save"}})
    End Sub

    <Fact>
    Public Sub AddThenEditThroughTheViewer_StoresAndListsTheEntry()
        Dim web As New WebSession(db)
        web.Login("EMP1", "demo")
        ' The viewer is opened before the form; after each save the session is expected back on
        ' the viewer.
        web.Get("/Mobile/mTimeViewer.aspx")
        web.Get("/Mobile/mAddEditTE.aspx")
        Save(web, "2.5")
        Assert.Equal("/Mobile/mTimeViewer.aspx", web.Url)
        Assert.Contains(">Mock-ups<", web.Html)
        ' The new entry is billable and takes EMP1's rate of 80.
        Assert.Equal(1, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE EmployeeID = 'EMP1' AND ProjectID = 'P1' AND ActivityID = 'DESIGN' AND TEHours = 2.5 AND TEBill = -1 AND TEBillRate = 80"))
        web.Click("Edit")
        Assert.Equal("/Mobile/mAddEditTE.aspx", web.Url)
        ' Edit opens the form with the stored hours already filled in.
        Assert.Contains("value=""2.5""", web.Html)
        Save(web, "4")
        Assert.Equal("/Mobile/mTimeViewer.aspx", web.Url)
        Assert.Equal(1, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE EmployeeID = 'EMP1' AND TEHours = 4"))
    End Sub

    <Fact>
    Public Sub Save_RefusesHoursThatAreNoNumberAndADateThatDoesNotExist()
        Dim web As New WebSession(db)
        web.Login("EMP1", "demo")
        web.Get("/Mobile/mAddEditTE.aspx")
        ' "1.2.3" does not parse as a number.
        Save(web, "1.2.3")
        Assert.Equal("Please enter the hours as a number.", web.Text("lblMessage"))
        ' 31 February is used because it exists in no year.
        Save(web, "1", "31", "Feb")
        Assert.Equal("Please choose a date that exists.", web.Text("lblMessage"))
    End Sub

    <Fact>
    Public Sub Save_RefusesWithoutAddPermissionAndABilledEntryWithoutBilledEdit()
        Dim web As New WebSession(db)
        web.Login("EMP2", "demo")
        web.Get("/Mobile/mAddEditTE.aspx")
        Save(web, "1")
        ' EMP2's security string has to refuse adding, even though a form was filled.
        Assert.Equal("Your security settings do not allow to add new time entries.", web.Text("lblMessage"))
        web.Get("/Mobile/mAddEditTE.aspx?TEID=" & BilledTE)
        Save(web, "7")
        Assert.Equal("A billed time entry cannot be updated.", web.Text("lblMessage"))
        ' Neither refused save changed the data: EMP2 still has only the billed entry, with its
        ' single hour.
        Assert.Equal(1, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE EmployeeID = 'EMP2'"))
        Assert.Equal(1D, CDec(db.Exec("SELECT TEHours FROM TimeEntry WHERE TEID = '" & BilledTE & "'")))
    End Sub
End Class
