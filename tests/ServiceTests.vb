Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports BQClassLibrary
Imports Xunit

' The mobile REST service over HTTP, the way a mobile client calls it.
Public Class ServiceTests
    Implements IClassFixture(Of StandIn)

    Private Const BilledTE As String = "aaaaaaaa-0000-0000-0000-000000000001"
    Private Const BilledEL As String = "bbbbbbbb-0000-0000-0000-000000000001"
    Private ReadOnly db As StandIn
    Private ReadOnly json As New JavaScriptSerializer()

    ''' <summary>
    ''' xUnit builds one StandIn per test class and hands it to every test's constructor, so the row
    ''' count guards the seed: only the first test of the class inserts these rows. EMP1 is the only
    ''' web user, so EMP2 exists as an employee but cannot sign in. The two seeded entries carry
    ''' billing status 'P', which the save tests rely on to see an update refused.
    ''' </summary>
    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        If db.Exec("SELECT COUNT(*) FROM Employee") = 0 Then
            db.Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpEmail, EmpBillRate, EmpCostRate) VALUES ('EMP1', 'Jane', 'Smith', 'jane.smith@example.com', 120, 60);" &
                    "INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpEmail) VALUES ('EMP2', 'John', 'Doe', 'john.doe@example.com');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP1', 'WS', '" & Encryption.EncryptData("demo") & "');" &
                    "INSERT INTO Project (ProjectID, ProjectName, ClientID) VALUES ('P100', 'Website', 'ACME');" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable) VALUES ('DESIGN', 'Design', -1);" &
                    "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, ExpCost) VALUES ('MEALS', 'Meals', -1, 25);" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEHours, TEDate, TEBill, TEOT, TEPosted, TEBillStatus) VALUES ('" & BilledTE & "', 'EMP1', 'P100', 'DESIGN', 8, '2026-01-12', -1, 0, -1, 'P');" &
                    "INSERT INTO ExpenseLog (ELID, EmployeeID, ProjectID, ExpID, ELUnits, ELDate, ELBillable, ELPosted, ELBilled) VALUES ('" & BilledEL & "', 'EMP1', 'P100', 'MEALS', 1, '2026-01-12', -1, 0, 'P');")
        End If
    End Sub

    ' WCF writes dates as \/Date(ms+0000)\/, the serializer reads them without the offset.
    Private Function Parse(ByVal text As String) As Object
        ' The pattern drops the four-digit offset after the milliseconds (and accepts a leading
        ' minus), so "\/Date(1772323200000+0000)\/" becomes "\/Date(1772323200000)\/".
        ' JavaScriptSerializer returns objects as dictionaries and arrays as Object(), which the
        ' tests index late-bound by key or position.
        Return json.DeserializeObject(Regex.Replace(text, "(\\/Date\(-?\d+)[+-]\d{4}", "$1"))
    End Function

    Private Function [Get](ByVal op As String, ByVal query As String) As Object
        Return Parse(db.Http("/BQOWS/BQOService.svc/" & op & "?" & query))
    End Function

    Private Function Post(ByVal op As String, ByVal token As String, ByVal body As String) As Object
        ' Saves always run as EMP1; the token and employee id ride in the query and the JSON array
        ' goes in the body.
        Return Parse(db.Http("/BQOWS/BQOService.svc/" & op & "?tokenid=" & token & "&empid=EMP1", body))
    End Function

    ' Signs in: the password travels in the body, the rest in the query.
    Private Function SignIn(ByVal query As String, ByVal password As String) As Object
        ' The password is sent as a JSON string literal, so demo travels as "demo" with its
        ' quotes.
        Return Parse(db.Http("/BQOWS/BQOService.svc/ValidateUser?" & query, json.Serialize(password)))
    End Function

    Private Function Token() As String
        ' A non-empty baseurl with a blank datafileID gives the sign-in that the list and save
        ' tests use for EMP1.
        Return SignIn("uid=EMP1&baseurl=x&datafileID=", "demo")("TokenString")
    End Function

    Private Function List(ByVal op As String, ByVal tokenID As String, Optional ByVal empID As String = "EMP1") As Object()
        ' Empty lastupdated and pwhereclause ask for every row without a filter; the list
        ' operations answer with a JSON array.
        Return [Get](op, "tokenid=" & tokenID & "&empid=" & empID & "&lastupdated=&pwhereclause=")
    End Function

    <Fact>
    Public Sub ValidateUser_FromTheSettingsFile_SignsInOrRefuses()
        Dim user = SignIn("uid=EMP1&baseurl=x&datafileID=", "demo")
        Assert.Equal("Successful", user("StatusMessage"))
        Assert.Equal("EMP1", user("EmployeeID"))
        ' The token is URL-encoded, fields separated by "|]"; the second field decrypts to "BQ"
        ' and the fifth is a plain "0".
        Dim parts = HttpUtility.UrlDecode(user("TokenString")).Split(New String() {"|]"}, StringSplitOptions.None)
        Assert.Equal("BQ", Encryption.DecryptData(parts(1)))
        Assert.Equal("0", parts(4))
        ' EMP2 has an Employee row but no WebUsers row, so the right password still gets the
        ' invalid-user message.
        Dim notWebUser = SignIn("uid=EMP2&baseurl=x&datafileID=", "demo")
        Assert.Equal("Status: Invalid User ID.", notWebUser("StatusMessage"))
        Assert.Null(notWebUser("TokenString"))
        Dim wrong = SignIn("uid=EMP1&baseurl=x&datafileID=", "nope")
        Assert.Null(wrong("EmployeeID"))
        Assert.Null(wrong("TokenString"))
        Assert.Equal("Status: Invalid password.", wrong("StatusMessage"))
        ' A GET carrying the password in the query is answered with an error status, which
        ' WebClient raises as WebException.
        Assert.Throws(Of Net.WebException)(Function() [Get]("ValidateUser", "uid=EMP1&pwd=demo&baseurl=x&datafileID="))
    End Sub

    <Fact>
    Public Sub ValidateUser_ThroughTheOnlineHost_HandlesOneOrSeveralDatafiles()
        ' With baseurl empty the uid is an e-mail and the passwords are not the seeded "demo", so
        ' these answers come from the online host's accounts.
        Dim one = SignIn("uid=jane.smith@example.com&baseurl=&datafileID=", "jane")
        Assert.Equal("Successful", one("StatusMessage"))
        Assert.Equal("EMP1", one("EmployeeID"))
        ' The host-issued token must open the same database, since it lists the seeded EMP1.
        Assert.Equal("EMP1", List("GetEmployeeList", one("TokenString"))(0)("EmpID"))
        Dim several = SignIn("uid=john.doe@example.com&baseurl=&datafileID=", "john")
        Assert.Equal("Multiple Datafiles", several("StatusMessage"))
        ' With several datafiles TokenString holds a JSON array of them instead of a token.
        Dim files As Object() = json.DeserializeObject(several("TokenString"))
        Assert.Equal(New String() {"2", "3"}, files.Select(Function(f) CStr(f("DataFileID"))).ToArray())
        Assert.Equal("Successful", SignIn("uid=john.doe@example.com&baseurl=&datafileID=2", "john")("StatusMessage"))
        Assert.Equal("Invalid user name or password.", SignIn("uid=john.doe@example.com&baseurl=&datafileID=", "x")("StatusMessage"))
        Assert.Null(SignIn("uid=john.doe@example.com&baseurl=&datafileID=2", "x")("TokenString"))
        ' A datafileID that is not one of this user's (1) is treated like none, so the choice is
        ' offered again.
        Assert.Equal("Multiple Datafiles", SignIn("uid=john.doe@example.com&baseurl=&datafileID=1", "john")("StatusMessage"))
        ' A datafile whose server does not answer: the refusal shows no connection string
        Dim accounts = IO.Path.Combine(db.RunFolder, "accounts.xml")
        ' Adds account 9 inside the OnlineHost element; its datafile points at port 1 on loopback,
        ' where nothing answers. The edit stays in this fixture's accounts.xml for later tests.
        IO.File.WriteAllText(accounts, IO.File.ReadAllText(accounts).Replace("</OnlineHost>", "<Account ID=""9""><DataFile ID=""9"" Server=""127.0.0.1,1"" Database=""BQ"" UserID=""sa"" Password=""secret"" /><User Name=""down"" Password=""down"" /></Account></OnlineHost>"))
        ' Exact equality, trailing space included, proves nothing is appended to the message.
        Assert.Equal("The application encountered problem when trying to open your database. ", SignIn("uid=down&baseurl=&datafileID=", "down")("StatusMessage"))
    End Sub

    <Theory>
    <InlineData("GetActivityList", "ActID", "DESIGN")>
    <InlineData("GetExpenseList", "ExpID", "MEALS")>
    <InlineData("GetProjectList", "ProjID", "P100")>
    <InlineData("GetEmployeeList", "EmpID", "EMP1")>
    <InlineData("GetTimeEntry", "TEID", BilledTE)>
    <InlineData("GetExpenseLog", "ELID", BilledEL)>
    Public Sub Lists_ReturnTheStoredRows(ByVal op As String, ByVal key As String, ByVal expected As String)
        ' A row's Message field carries the call's outcome alongside its data.
        Dim rows = List(op, Token())
        Assert.Equal(expected, rows(0)(key))
        Assert.Equal("Collection Retrieved Successfully", rows(0)("Message"))
    End Sub

    <Fact>
    Public Sub Lists_TakeAWhereClauseThatHoldsAnEqualsSign()
        Dim t = Token()
        ' The where clause ClientID='ACME' is sent as ClientID%3D%27ACME%27, so its "=" and quotes
        ' are escaped.
        Assert.Equal("P100", [Get]("GetProjectList", "tokenid=" & t & "&empid=EMP1&lastupdated=&pwhereclause=ClientID%3D%27ACME%27")(0)("ProjID"))
        Assert.Equal("No Records Found", [Get]("GetProjectList", "tokenid=" & t & "&empid=EMP1&lastupdated=&pwhereclause=ClientID%3D%27NONE%27")(0)("Message"))
    End Sub

    <Fact>
    Public Sub Lists_RefuseATokenThatOpensNoDatabaseAndSayWhenEmpty()
        Dim sep = HttpUtility.UrlEncode("|]")
        ' A forged token in the same layout as a real one: four encrypted fields then three plain
        ' ones, URL-encoded separators included. Its server is port 1 on loopback, so opening the
        ' database fails.
        Dim bad = String.Join(sep, {"127.0.0.1,1", "BQ", "sa", "sa"}.Select(Function(p) Encryption.EncryptData(p))) & sep & "0" & sep & "1" & sep & "1" & sep
        Assert.Equal("Authentication Failed", List("GetTimeEntry", bad)(0)("Message"))
        ' EMP2 owns no time entries, so the answer is one row that only holds the message.
        Assert.Equal("No Records Found", List("GetTimeEntry", Token(), "EMP2")(0)("Message"))
    End Sub

    <Fact>
    Public Sub SaveTimeEntryData_InsertsUpdatesDeletesAndRefusesABilledEntry()
        Dim t = Token(), id = Guid.NewGuid().ToString()
        ' HOURS is a placeholder swapped per call; the date is already in the offset-free form.
        Dim entry = "{""TEID"":""" & id & """,""EmployeeID"":""EMP1"",""ProjectID"":""P100"",""ActivityID"":""DESIGN"",""TEDescription"":""Mock-ups"",""TEHours"":HOURS,""TEDate"":""\/Date(1772323200000)\/"",""TEBill"":true,""TEOT"":false}"
        Assert.Equal("Inserted Successfully", Post("SaveTimeEntryData", t, "[" & entry.Replace("HOURS", "3.5") & "]")(0)("Message"))
        Assert.Equal(3.5D, CDec(db.Exec("SELECT TEHours FROM TimeEntry WHERE TEID = '" & id & "'")))
        ' One batch can mix rows: the fresh id now exists and is updated, the billed row is
        ' refused, and results come back in the order sent.
        Dim result = Post("SaveTimeEntryData", t, "[" & entry.Replace("HOURS", "4") & "," & entry.Replace(id, BilledTE).Replace("HOURS", "1") & "]")
        Assert.Equal("Updated Successfully", result(0)("Message"))
        Assert.Equal("A billed time entry cannot be updated.", result(1)("Message"))
        ' No date: SqlClient refuses year 1 for a datetime, so the update fails and says so
        Assert.Equal("Error in updating Time Entry", Post("SaveTimeEntryData", t, "[" & entry.Replace("HOURS", "5").Replace(",""TEDate"":""\/Date(1772323200000)\/""", "") & "]")(0)("Message"))
        ' The failed update left the row at the 4 hours it had.
        Assert.Equal(4D, CDec(db.Exec("SELECT TEHours FROM TimeEntry WHERE TEID = '" & id & "'")))
        Assert.Equal(8D, CDec(db.Exec("SELECT TEHours FROM TimeEntry WHERE TEID = '" & BilledTE & "'")))
        ' A delete needs only the key and ToBeDeleted.
        Assert.Equal("Data deleted successfully.", Post("SaveTimeEntryData", t, "[{""TEID"":""" & id & """,""ToBeDeleted"":true}]")(0)("Message"))
        Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM TimeEntry WHERE TEID = '" & id & "'"))
    End Sub

    <Fact>
    Public Sub SaveExpenseEntryData_InsertsUpdatesDeletesAndRefusesABilledEntry()
        Dim t = Token(), id = Guid.NewGuid().ToString()
        ' ELChgAmt is sent as 0, so the stored charge is worked out by the service.
        Dim entry = "{""ELID"":""" & id & """,""EmployeeID"":""EMP1"",""ProjectID"":""P100"",""ExpID"":""MEALS"",""ELDescription"":""Lunch"",""ELUnits"":UNITS,""ELCost"":25,""ELMarkup"":10,""ELChgAmt"":0,""ELDate"":""\/Date(1772323200000)\/"",""ELBillable"":true}"
        Assert.Equal("Inserted Successfully", Post("SaveExpenseEntryData", t, "[" & entry.Replace("UNITS", "2") & "]")(0)("Message"))
        ' 2 units × 25 cost = 50, plus 10% markup = 55.
        Assert.Equal(55D, CDec(db.Exec("SELECT ELChgAmt FROM ExpenseLog WHERE ELID = '" & id & "'")))
        Dim result = Post("SaveExpenseEntryData", t, "[" & entry.Replace("UNITS", "3") & "," & entry.Replace(id, BilledEL).Replace("UNITS", "9") & "]")
        Assert.Equal("Updated Successfully", result(0)("Message"))
        Assert.Equal("A billed expense entry cannot be updated.", result(1)("Message"))
        ' A missing expense date is expected to report the same text as the time-entry case.
        Assert.Equal("Error in updating Time Entry", Post("SaveExpenseEntryData", t, "[" & entry.Replace("UNITS", "7").Replace(",""ELDate"":""\/Date(1772323200000)\/""", "") & "]")(0)("Message"))
        Assert.Equal(3D, CDec(db.Exec("SELECT ELUnits FROM ExpenseLog WHERE ELID = '" & id & "'")))
        Assert.Equal("Data deleted successfully.", Post("SaveExpenseEntryData", t, "[{""ELID"":""" & id & """,""ToBeDeleted"":true}]")(0)("Message"))
        Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM ExpenseLog WHERE ELID = '" & id & "'"))
    End Sub

    <Fact>
    Public Sub CreateNewAccount_RecordsTheAccountOnceAtTheOnlineHost()
        Dim account = "{""Email"":""new.user@example.com"",""FirstName"":""New"",""LastName"":""User"",""CompanyName"":""New Co""}"
        ' CreateNewAccount takes no token; the account JSON is posted on its own.
        Dim status = Parse(db.Http("/BQOWS/BQOService.svc/CreateNewAccount", account))
        Assert.StartsWith("Success (Account ID ", status("Message"))
        status = Parse(db.Http("/BQOWS/BQOService.svc/CreateNewAccount", account))
        ' The repeat is refused on its e-mail alone, as the body is identical.
        Assert.Equal("An account with this e-mail already exists.", status("Message"))
    End Sub
End Class
