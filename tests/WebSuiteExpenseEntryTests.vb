Imports System.Collections.Specialized
Imports BQClassLibrary
Imports Xunit

' Adding and editing an expense entry on mAddEditEL.aspx, over HTTP, behind the licence check.
Public Class WebSuiteExpenseEntryTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' The class gets its own StandIn, so the guard seeds once per class. EMP2 auto-approves
        ' expenses; P2 requires a memo, P3 admits only budget B1's employees (EMP9 directly, EMP2
        ' through group G1), P4 auto-approves expense entries.
        If db.Exec("SELECT COUNT(*) FROM WebUsers") = 0 Then
            Dim pwd = Encryption.EncryptData("demo")
            db.Exec("INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP1', 'WS', '" & pwd & "');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('EMP2', 'WS', '" & pwd & "');" &
                    "INSERT INTO Employee (EmployeeID, IsSub, AutoApproveExpense) VALUES ('EMP1', 0, 0);" &
                    "INSERT INTO Employee (EmployeeID, IsSub, AutoApproveExpense) VALUES ('EMP2', 0, -1);" &
                    "INSERT INTO Project (ProjectID, ProjectName, Use_EmpfromBudgetOnly, TEMemoRequired, AutoApproveEL) VALUES ('P1', 'Plain', 0, 0, 0);" &
                    "INSERT INTO Project (ProjectID, ProjectName, Use_EmpfromBudgetOnly, TEMemoRequired, AutoApproveEL) VALUES ('P2', 'Memo', 0, -1, 0);" &
                    "INSERT INTO Project (ProjectID, ProjectName, Use_EmpfromBudgetOnly, BudgetID, TEMemoRequired, AutoApproveEL) VALUES ('P3', 'Budget', -1, 'B1', 0, 0);" &
                    "INSERT INTO Project (ProjectID, ProjectName, Use_EmpfromBudgetOnly, TEMemoRequired, AutoApproveEL) VALUES ('P4', 'Auto', 0, 0, -1);" &
                    "INSERT INTO BudgetExpense (BudgetID, EmployeeID) VALUES ('B1', 'EMP9');" &
                    "INSERT INTO BudgetExpense (BudgetID, EGID) VALUES ('B1', 'G1');" &
                    "INSERT INTO EmployeeGroupDetail (EGID, EmployeeID) VALUES ('G1', 'EMP2');" &
                    "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, ExpCost, ExpMarkUp, Reimbursable, IsInActive) VALUES ('MEALS', 'Meals', -1, 20, 10, -1, 0);")
        End If
    End Sub

    ' Opens the page (for an ELID when given), chooses the project and saves the form.
    ' The billable and reimbursable boxes are ticked unless ticked is False.
    Private Function Save(ByVal uid As String, ByVal project As String, ByVal units As String, ByVal year As String, ByVal memo As String, Optional ByVal elid As String = "", Optional ByVal ticked As Boolean = True) As WebSession
        ' A new session per save keeps cookies from one user out of the next.
        Dim web As New WebSession(db)
        web.Login(uid, "demo")
        web.Get("/Mobile/mAddEditEL.aspx" & If(elid = "", "", "?ELID=" & elid))
        ' Project options carry values like "P1 |. …"; an empty project matches nothing, so
        ' ddProjID is later posted empty.
        Dim projectValue = Text.RegularExpressions.Regex.Match(web.Html, "value=""(" & project & " \|\. [^""]*)""").Groups(1).Value
        ' Choosing posts the auto-postback list back, so the expense value is read from the page
        ' that post-back returns.
        If project <> "" Then web.Choose("ddProjID", projectValue)
        Dim expenseValue = Text.RegularExpressions.Regex.Match(web.Html, "value=""(MEALS \|\. [^""]*)""").Groups(1).Value
        Dim fields As New NameValueCollection From {{"ddProjID", projectValue}, {"ddExpID", expenseValue}, {"ddMonth", "Mar"}, {"ddDay", "4"}, {"ddYear", year},
                                                    {"txtUnits", units}, {"txtCost", "20"}, {"txtMU", "10"}, {"txtELDescription", "Lunch"}, {"txtELMemo", memo}, {"cmdSave", "Save"}}
        ' Browsers send an unticked checkbox not at all, so leaving these out clears both boxes.
        If ticked Then fields.Add("chkBillable", "on") : fields.Add("chkReimb", "on")
        web.Post(fields)
        Return web
    End Function

    Private Function Count(ByVal where As String) As Integer
        Return db.Exec("SELECT COUNT(*) FROM ExpenseLog WHERE " & where)
    End Function

    <Fact>
    Public Sub AddThenEdit_StoresTheEntryAsTheRulesSetIt()
        ' Landing on the viewer page is the sign of a saved entry.
        Dim web = Save("EMP1", "P1", "2", Date.Today.Year.ToString(), "see receipt")
        Assert.Equal("/Mobile/mExpViewer.aspx", web.Url)
        Dim elid = db.Exec("SELECT ELID FROM ExpenseLog WHERE EmployeeID = 'EMP1' AND ProjectID = 'P1'").ToString()
        ' 2 units × 20 cost = 40, plus 10% markup = 44; Mar and 4 give ELDate year-03-04, and
        ' ELPosted stays 0 because neither EMP1 nor P1 auto-approves.
        Assert.Equal(1, Count("ELID = '" & elid & "' AND ExpID = 'MEALS' AND ELUnits = 2 AND ELCost = 20 AND ELMarkup = 10 AND ELChgAmt = 44" &
                              " AND ELBillable = -1 AND Reimbursable = -1 AND ELPosted = 0 AND ELMemo = 'see receipt' AND ELDate = '" & Date.Today.Year & "-03-04'"))
        ' Passing the ELID edits that row, so the count by ELID finds it with the new units.
        web = Save("EMP1", "P1", "5", Date.Today.Year.ToString(), "see receipt", elid)
        Assert.Equal("/Mobile/mExpViewer.aspx", web.Url)
        Assert.Equal(1, Count("ELID = '" & elid & "' AND ELUnits = 5 AND ProjectID = 'P1'"))
        ' Boxes left clear: neither billable nor reimbursable
        Save("EMP1", "P1", "3", Date.Today.Year.ToString(), "", ticked:=False)
        Assert.Equal(1, Count("EmployeeID = 'EMP1' AND ELUnits = 3 AND ELBillable = 0 AND Reimbursable = 0"))
    End Sub

    <Fact>
    Public Sub Save_RefusesOldDatesBudgetProjectsMissingMemosAndNoProject()
        ' A date three years back is refused with the page's message rather than stored.
        Dim old = Save("EMP1", "P1", "1", (Date.Today.Year - 3).ToString(), "")
        Assert.Contains("restrict you from recording a expense entry", old.Html)
        Assert.Contains("Your Employee id is not a part of that budget", Save("EMP1", "P3", "1", Date.Today.Year.ToString(), "").Html)
        Assert.Equal("/Mobile/mExpViewer.aspx", Save("EMP2", "P3", "1", Date.Today.Year.ToString(), "").Url) ' a member of the budget's group
        Assert.Contains("alert('Memo is a required field.')", Save("EMP1", "P2", "1", Date.Today.Year.ToString(), "").Html)
        ' With no project the post stays on the add page.
        Assert.Equal("/Mobile/mAddEditEL.aspx", Save("EMP1", "", "1", Date.Today.Year.ToString(), "").Url)
        ' AND binds tighter than OR here, so this counts P2 rows, EMP1's P3 rows and any
        ' earlier-year row: none of the refused saves may exist.
        Assert.Equal(0, Count("ProjectID = 'P2' OR EmployeeID = 'EMP1' AND ProjectID = 'P3' OR ELDate < '" & Date.Today.Year & "-01-01'"))
    End Sub

    <Fact>
    Public Sub Save_ApprovesWhenTheProjectOrTheEmployeeApprovesAutomatically()
        ' P4 approves for any employee; EMP2 approves on any project, P1 included.
        Save("EMP1", "P4", "1", Date.Today.Year.ToString(), "")
        Save("EMP2", "P1", "1", Date.Today.Year.ToString(), "")
        Assert.Equal(1, Count("EmployeeID = 'EMP1' AND ProjectID = 'P4' AND ELPosted = -1"))
        Assert.Equal(1, Count("EmployeeID = 'EMP2' AND ProjectID = 'P1' AND ELPosted = -1"))
        ' An edit keeps the employee's automatic approval, whatever the approval box says
        Save("EMP2", "P1", "2", Date.Today.Year.ToString(), "", db.Exec("SELECT ELID FROM ExpenseLog WHERE EmployeeID = 'EMP2' AND ProjectID = 'P1'").ToString())
        Assert.Equal(1, Count("EmployeeID = 'EMP2' AND ProjectID = 'P1' AND ELUnits = 2 AND ELPosted = -1"))
    End Sub
End Class
