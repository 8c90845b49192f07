Imports BQClassLibrary
Imports Xunit

' The time and expense viewers and the delete page, over HTTP, behind the licence check.
Public Class WebSuiteViewerTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn
    ''' <summary>
    ''' Today's date in the format the seeded rows use. It is read once, so a run that crosses
    ''' midnight would compare against yesterday.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd")

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' Seeds once per fixture. EMP1's entries cover today and an old date, posted and not. EMP2
        ' owns te-other and el-other. EMP2, EMP3 and EMP5 get the security strings the security
        ' test relies on.
        If db.Exec("SELECT COUNT(*) FROM WebUsers") = 0 Then
            Dim pwd = Encryption.EncryptData("demo")
            db.Exec("INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP1', 'WS', '" & pwd & "');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP2', 'WS', '" & pwd & "');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP3', 'WS', '" & pwd & "');" &
                    "INSERT INTO Settings (SettingName, SettingValue) VALUES ('SECURITY_ON', '1');" &
                    "INSERT INTO SecuritySettings (EmployeeID, SecurityType, SecuritySetting) VALUES ('EMP2', 8, '1|1|0|1');" &
                    "INSERT INTO SecuritySettings (EmployeeID, SecurityType, SecuritySetting) VALUES ('EMP3', 8, '0|1|1|1');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP5', 'WS', '" & pwd & "');" &
                    "INSERT INTO SecuritySettings (EmployeeID, SecurityType, SecuritySetting) VALUES ('EMP5', 10, '0|1|1|1');" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours, TEDescription, TEPosted) VALUES ('{10000000-0000-0000-0000-000000000001}', 'EMP1', 'ALPHA', 'DESIGN', '" & Today & "', 2, 'te-today', -1);" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours, TEDescription, TEPosted) VALUES ('{10000000-0000-0000-0000-000000000002}', 'EMP1', 'BETA', 'DESIGN', '" & Today & "', 3, 'te-second', 0);" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours, TEDescription, TEPosted) VALUES ('{10000000-0000-0000-0000-000000000003}', 'EMP1', 'ALPHA', 'DESIGN', '2001-05-05', 1, 'te-old', 0);" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours, TEDescription, TEPosted) VALUES ('{10000000-0000-0000-0000-000000000004}', 'EMP2', 'ALPHA', 'DESIGN', '" & Today & "', 4, 'te-other', 0);" &
                    "INSERT INTO ExpenseLog (ELID, EmployeeID, ProjectID, ExpID, ELDate, ELChgAmt, ELDescription, ELPosted) VALUES ('{20000000-0000-0000-0000-000000000001}', 'EMP1', 'ALPHA', 'MEALS', '" & Today & "', 12, 'el-today', 0);" &
                    "INSERT INTO ExpenseLog (ELID, EmployeeID, ProjectID, ExpID, ELDate, ELChgAmt, ELDescription, ELPosted) VALUES ('{20000000-0000-0000-0000-000000000002}', 'EMP1', 'ALPHA', 'MEALS', '2001-05-05', 7, 'el-old', -1);" &
                    "INSERT INTO ExpenseLog (ELID, EmployeeID, ProjectID, ExpID, ELDate, ELChgAmt, ELDescription, ELPosted) VALUES ('{20000000-0000-0000-0000-000000000003}', 'EMP2', 'ALPHA', 'MEALS', '" & Today & "', 5, 'el-other', 0);")
        End If
    End Sub

    ''' <summary>
    ''' Logs in with the shared password and opens the given page under /Mobile/.
    ''' </summary>
    Private Function Session(ByVal uid As String, ByVal page As String) As WebSession
        Dim web As New WebSession(db)
        web.Login(uid, "demo")
        web.Get("/Mobile/" & page)
        Return web
    End Function

    Private Shared Function Shows(ByVal html As String, ByVal ParamArray texts() As String) As String
        ' A text counts only when it is the whole content of an element, so "p1" does not match
        ' "p11". Found texts are returned in the order they were asked for.
        Return String.Join(",", texts.Where(Function(t) html.Contains(">" & t & "<")))
    End Function

    <Fact>
    Public Sub TimeViewer_ListsOwnEntriesOfThePeriodAndFiltersByApproval()
        Dim web = Session("EMP1", "mTimeViewer.aspx")
        ' The default period holds only today's entries of the signed-in user, so te-old and
        ' EMP2's te-other are left out.
        Assert.Equal("te-today,te-second", Shows(web.Html, "te-today", "te-second", "te-old", "te-other"))
        web.Choose("ddPeriod", "All")
        Assert.Equal("te-today,te-second,te-old", Shows(web.Html, "te-today", "te-second", "te-old", "te-other"))
        web.Choose("ddApplyFilters", "Approved")
        ' Approved keeps only posted entries, which is te-today alone.
        Assert.Equal("te-today", Shows(web.Html, "te-today", "te-second", "te-old"))
    End Sub

    <Fact>
    Public Sub Viewers_NextPageKeepsTheChosenSort()
        ' EMP6 gets eleven time entries and eleven expenses numbered 1 to 11 by hours and amount,
        ' one more than a page of ten.
        db.Exec("INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP6', 'WS', '" & Encryption.EncryptData("demo") & "');" &
                String.Concat(Enumerable.Range(1, 11).Select(Function(n) "INSERT INTO TimeEntry (TEID, EmployeeID, TEDate, aHours, TEDescription) VALUES ('" & Guid.NewGuid().ToString() & "', 'EMP6', '" & Today & "', " & n & ", 'p" & n & "');" &
                    "INSERT INTO ExpenseLog (ELID, EmployeeID, ELDate, ELChgAmt, ELDescription) VALUES ('" & Guid.NewGuid().ToString() & "', 'EMP6', '" & Today & "', " & n & ", 'p" & n & "');")))
        For Each page In {"mTimeViewer.aspx|Hours", "mExpViewer.aspx|Amount"}
            Dim web = Session("EMP6", page.Split("|"c)(0))
            web.Click(page.Split("|"c)(1))
            ' If p11 is not on the first page after one click, the sort is ascending, and a second
            ' click makes it descending.
            If Not web.Html.Contains(">p11<") Then web.Click(page.Split("|"c)(1)) ' descending
            web.Click("&gt;")
            ' Descending, the first page holds p11 down to p2, so the next page must keep that
            ' order and show only p1.
            Assert.Equal("p1", Shows(web.Html, "p1", "p11"))
        Next
    End Sub

    <Fact>
    Public Sub TimeViewer_SortingAColumnTwiceReversesIt()
        Dim web = Session("EMP1", "mTimeViewer.aspx")
        web.Click("Hours")
        ' te-today has 2 hours and te-second 3, so the first click sorts ascending.
        Assert.True(web.Html.IndexOf("te-today") < web.Html.IndexOf("te-second"))
        web.Click("Hours")
        Assert.True(web.Html.IndexOf("te-second") < web.Html.IndexOf("te-today"))
    End Sub

    <Fact>
    Public Sub ExpenseViewer_ListsOwnEntriesOfThePeriodAndFiltersByApproval()
        Dim web = Session("EMP1", "mExpViewer.aspx")
        ' Today's own expense only: el-old is outside the period, and el-other belongs to EMP2.
        Assert.Equal("el-today", Shows(web.Html, "el-today", "el-old", "el-other"))
        web.Choose("ddPeriod", "All")
        web.Choose("ddApplyFilters", "Approved")
        ' Over all periods, only the posted expense el-old is approved.
        Assert.Equal("el-old", Shows(web.Html, "el-today", "el-old", "el-other"))
    End Sub

    <Fact>
    Public Sub Viewers_PagerCountsOnlyTheFilteredEntries()
        ' EMP4 gets eleven unnamed entries of each kind, and only the first is posted.
        db.Exec("INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP4', 'WS', '" & Encryption.EncryptData("demo") & "');" &
                String.Concat(Enumerable.Range(1, 11).Select(Function(n) "INSERT INTO TimeEntry (TEID, EmployeeID, TEDate, TEPosted) VALUES ('" & Guid.NewGuid().ToString() & "', 'EMP4', '" & Today & "', " & If(n = 1, -1, 0) & ");" &
                    "INSERT INTO ExpenseLog (ELID, EmployeeID, ELDate, ELPosted) VALUES ('" & Guid.NewGuid().ToString() & "', 'EMP4', '" & Today & "', " & If(n = 1, -1, 0) & ");")))
        For Each page In {"mTimeViewer.aspx", "mExpViewer.aspx"}
            Dim web = Session("EMP4", page)
            ' Eleven entries need a next-page link.
            Assert.Contains("&gt;</a>", web.Html)
            web.Choose("ddApplyFilters", "Approved")
            ' Once filtered to the single approved entry, the pager must not offer another page.
            Assert.DoesNotContain("&gt;</a>", web.Html)
        Next
    End Sub

    <Fact>
    Public Sub Delete_YesRemovesTheEntryAndItsWorkflowNoKeepsIt()
        Dim teid = Guid.NewGuid().ToString(), elid = Guid.NewGuid().ToString()
        ' Each new entry gets a WorkFlow row pointing at it, so the test can check that deleting
        ' the entry removes its workflow.
        db.Exec("INSERT INTO TimeEntry (TEID, EmployeeID, TEDate, TEDescription) VALUES ('" & teid & "', 'EMP1', '1999-01-01', 'te-gone');" &
                "INSERT INTO ExpenseLog (ELID, EmployeeID, ELDate, ELDescription) VALUES ('" & elid & "', 'EMP1', '1999-01-01', 'el-gone');" &
                "INSERT INTO WorkFlow (WorkFlowID, RecordID, SrvcType) VALUES ('" & Guid.NewGuid().ToString() & "', '" & teid & "', 1);" &
                "INSERT INTO WorkFlow (WorkFlowID, RecordID, SrvcType) VALUES ('" & Guid.NewGuid().ToString() & "', '" & elid & "', 2);")
        Dim web = Session("EMP1", "mTimeViewer.aspx")
        web.Choose("ddPeriod", "All")
        ' Opens the delete page through the first Delete link in the viewer.
        web.Click("Delete", 0)
        Assert.Equal("/Mobile/mDelete.aspx", web.Url)
        ' Another employee's entries stay
        For Each other In {"Type=TIME&ID=10000000-0000-0000-0000-000000000004", "Type=EXP&ID=20000000-0000-0000-0000-000000000003"}
            web.Get("/Mobile/mDelete.aspx?" & other)
            web.Post(New Specialized.NameValueCollection From {{"cmdYes", "Yes"}})
            ' Entries of EMP2 are refused for EMP1, even when their IDs are typed into the URL.
            Assert.Equal("This entry cannot be deleted.", web.Text("lblMessage"))
        Next
        Assert.Equal(1, db.Exec("SELECT COUNT(*) FROM ExpenseLog WHERE ELID = '{20000000-0000-0000-0000-000000000003}'"))
        web.Get("/Mobile/mDelete.aspx?Type=TIME&ID=" & teid)
        web.Post(New Specialized.NameValueCollection From {{"cmdNo", "No"}})
        ' No returns to the time viewer and keeps the entry.
        Assert.Equal("/Mobile/mTimeViewer.aspx", web.Url)
        Assert.Equal(1, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE TEID = '" & teid & "'"))
        web.Get("/Mobile/mDelete.aspx?Type=TIME&ID=" & teid)
        web.Post(New Specialized.NameValueCollection From {{"cmdYes", "Yes"}})
        Assert.Equal("/Mobile/mTimeViewer.aspx", web.Url)
        web.Get("/Mobile/mDelete.aspx?Type=EXP&ID=" & elid)
        web.Post(New Specialized.NameValueCollection From {{"cmdYes", "Yes"}})
        ' After a delete the session goes back to the viewer matching the entry's type.
        Assert.Equal("/Mobile/mExpViewer.aspx", web.Url)
        Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE TEID = '" & teid & "'"))
        Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM ExpenseLog WHERE ELID = '" & elid & "'"))
        ' The whole WorkFlow table must be empty, which holds only while these two rows are the
        ' only ones in it.
        Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM WorkFlow"))
    End Sub

    <Fact>
    Public Sub Security_KeepsAnEntryWithoutDeletePermissionAndRefusesTheTimeCardOrExpenseLog()
        Dim web = Session("EMP2", "mDelete.aspx?Type=TIME&ID=10000000-0000-0000-0000-000000000004")
        ' EMP2 asks to delete its own entry, but its security string keeps the entry in place.
        web.Post(New Specialized.NameValueCollection From {{"cmdYes", "Yes"}})
        Assert.Equal(1, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE TEID = '{10000000-0000-0000-0000-000000000004}'"))
        ' EMP3's string makes the time viewer answer with the permissions message instead of the
        ' page.
        Assert.StartsWith("<center><font face=Arial><b>You do not have proper permissions", Session("EMP3", "mTimeViewer.aspx").Html)
        ' Without the expense log a user still logs in; only the expense viewer refuses
        web = New WebSession(db)
        web.Login("EMP5", "demo")
        ' EMP5's type 10 setting still lets the login reach the navigator.
        Assert.Equal("/Mobile/mNavigator.aspx", web.Url)
        Assert.StartsWith("<center><font face=Arial><b>You do not have proper permissions", web.Get("/Mobile/mExpViewer.aspx"))
    End Sub
End Class
