Imports System.Data.SqlClient
Imports BQClassLibrary
Imports Xunit

' The library as the mobile service calls it.
Public Class LibraryServiceTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' Seeds employees, a project, activities, expenses, employee controls and web users once, then
    ''' drives the library the way the mobile service does. Time and expense entries are inserted,
    ''' updated, read back and deleted through BQTimeEntry.TimeEntry and BQExpenseLog.ExpenseEntry.
    ''' The activity and expense lists are checked with security off and on, and sign-in and the
    ''' per-employee security settings are read. A test that turns the Shared isSecurityOn flags on
    ''' turns them off again at its end.
    ''' </summary>
    Private ReadOnly db As StandIn

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' A new instance is made for each test but the database is shared, so the rows go in only
        ' while Employee is empty.
        If db.Exec("SELECT COUNT(*) FROM Employee") = 0 Then
            db.Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpBillRate, EmpCostRate, AutoApproveExpense) VALUES ('E1', 'Ann', 'Lee', 100, 40, 0);" &
                    "INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpBillRate, EmpCostRate, AutoApproveExpense) VALUES ('E2', 'Bob', 'Ray', 90, 30, 0);" &
                    "INSERT INTO Project (ProjectID, ProjectName, AutoApproveEL) VALUES ('P1', 'Alpha', -1);" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable) VALUES ('A1', 'Design', -1);" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable) VALUES ('A2', 'Admin', 0);" &
                    "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, ExpCost, Reimbursable) VALUES ('X1', 'Mileage', -1, 0.5, -1);" &
                    "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, ExpCost, Reimbursable) VALUES ('X2', 'Meals', -1, 20, 0);" &
                    "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType) VALUES ('E1', 'A2', 2);" &
                    "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType) VALUES ('E1', 'X2', 3);" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('E1', 'WS1', '" & Encryption.EncryptData("secret") & "');" &
                    "INSERT INTO WebUsers (EmployeeID, Misc1, Password) VALUES ('E2', 'XX1', '" & Encryption.EncryptData("secret") & "');")
        End If
    End Sub

    Private Function Table(ByVal cn As SqlConnection, ByVal sql As String) As DataTable
        ' Uses a TimeEntry object only for its GetDataTable query, so tests can read any table
        ' over the same connection.
        Return New BQTimeEntry.TimeEntry(cn, BQTimeEntry.DataBaseType.SQL).GetDataTable(cn, sql, 0, 0, 0, True)
    End Function

    <Fact>
    Public Sub TimeEntry_InsertUpdateDelete_StoresWhatTheServiceHandsIn()
        Using cn = db.Open()
            Dim te As New BQTimeEntry.TimeEntry(cn, BQTimeEntry.DataBaseType.SQL)
            te.TEID = Guid.NewGuid().ToString()
            te.EmployeeID = "E1" : te.ProjectID = "P1" : te.ActivityID = "A1" : te.Description = "Mock-ups"
            te.TEHours = 2.5D : te.aHours = 2.5D : te.TEDate = #3/2/2026# : te.Billable = True
            ' E1's row carries EmpBillRate 100, which the insert writes into TEBillRate, as
            ' checked below.
            te.EmployeeTable = Table(cn, "Select Employee.* from Employee WHERE Employee.EmployeeID='E1'")
            Assert.True(te.InsertTimeEntry())
            Dim row = Table(cn, "SELECT * FROM TimeEntry WHERE TEID = '" & te.TEID & "'").Rows(0)
            Assert.Equal(2.5D, CDec(row("TEHours")))
            Assert.Equal(#3/2/2026#, CDate(row("TEDate")))
            ' Billable True is stored as -1, the Visual Basic value of True.
            Assert.Equal(-1, CInt(row("TEBill")))
            Assert.Equal(100D, CDec(row("TEBillRate")))

            te.TEHours = 4D : te.Billable = False
            ' 2.5 is the entry's hours before this update; the new 4 hours and the not-billable
            ' flag are read back below from a freshly loaded object.
            Assert.True(te.UpdateTimeEntry(2.5))
            Dim loaded As New BQTimeEntry.TimeEntry(cn, BQTimeEntry.DataBaseType.SQL) With {.TEID = te.TEID}
            Assert.True(loaded.GetTimeEntryDetails(""))
            Assert.Equal(4D, loaded.TEHours)
            Assert.False(loaded.Billable)

            te.DeleteTimeEntry()
            Assert.Equal("Data deleted successfully.", te.ReturnMessage)
            ' A second delete finds no row and reports this in ReturnMessage instead of failing.
            te.DeleteTimeEntry()
            Assert.Equal("Time entry not found.", te.ReturnMessage)
        End Using
    End Sub

    <Fact>
    Public Sub ExpenseEntry_InsertUpdateDelete_ComputesAmountsFromTheTables()
        Using cn = db.Open()
            Dim el As New BQExpenseLog.ExpenseEntry(cn, BQExpenseLog.DataBaseType.SQL)
            el.ELID = Guid.NewGuid().ToString()
            el.EmployeeID = "E1" : el.ProjectID = "P1" : el.ExpenseID = "X1" : el.Description = "Client visit"
            el.Units = 40D : el.Markup = 10D : el.ELDate = #3/3/2026# : el.Billable = True
            el.EmployeeTable = Table(cn, "Select Employee.* from Employee WHERE Employee.EmployeeID='E1'")
            el.ProjectTable = Table(cn, "Select Project.* from Project WHERE Project.ProjectID='P1'")
            el.ExpenseTable = Table(cn, "Select Expense.* from Expense WHERE Expense.ExpID='X1'")
            Assert.True(el.InsertExpenseLog())
            ' Worked: ELCost is X1's ExpCost of 0.5, the cost amount is 40 units times 0.5 = 20,
            ' and the charge is 20 plus the 10 percent markup = 22.
            Dim row = ExpenseLog.GetExpenseLog(cn, "E1", "", "").Select("ELID = '" & el.ELID & "'")(0)
            Assert.Equal(0.5D, CDec(row("ELCost")))
            Assert.Equal(20D, CDec(row("ELCostAmt")))
            Assert.Equal(22D, CDec(row("ELChgAmt")))
            Assert.Equal(-1, CInt(row("ELPosted")))   ' the project approves expenses automatically
            Assert.Equal("Not Billed", row("ELBilled"))

            el.Units = 10D
            Assert.True(el.UpdateExpenseEntry())
            ' After the update, 10 units times 0.5 gives a cost amount of 5; db.Exec returns the
            ' query's single value.
            Assert.Equal(5D, CDec(db.Exec("SELECT ELCostAmt FROM ExpenseLog WHERE ELID = '" & el.ELID & "'")))

            el.DeleteExpenseEntry()
            Assert.Equal("Data deleted successfully.", el.ReturnMessage)
            Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM ExpenseLog WHERE ELID = '" & el.ELID & "'"))
        End Using
    End Sub

    <Fact>
    Public Sub EntryDetails_ReportABilledEntry()
        Dim teid = Guid.NewGuid(), elid = Guid.NewGuid()
        ' The rows are written straight to the database with status 'P'. The detail methods hand
        ' 'P' back unchanged, while the list from GetTimeEntry shows it as "Billed".
        db.Exec("INSERT INTO TimeEntry (TEID, EmployeeID, TEHours, TEBillStatus) VALUES ('" & teid.ToString() & "', 'E2', 1, 'P');" &
                "INSERT INTO ExpenseLog (ELID, EmployeeID, ELUnits, ELBilled) VALUES ('" & elid.ToString() & "', 'E2', 1, 'P')")
        Using cn = db.Open()
            Dim te As New BQTimeEntry.TimeEntry(cn, BQTimeEntry.DataBaseType.SQL) With {.TEID = teid.ToString()}
            te.GetTimeEntryDetails("")
            Assert.Equal("P", te.BillStatus)
            Dim el As New BQExpenseLog.ExpenseEntry(cn, BQExpenseLog.DataBaseType.SQL) With {.ELID = elid.ToString()}
            el.GetExpenseEntryDetails("")
            Assert.Equal("P", el.ELBilled)
        End Using
    End Sub

    Private Function Ids(ByVal dt As DataTable, ByVal column As String) As String
        Return String.Join(",", dt.Select("", column).Select(Function(r) r(column).ToString()))
    End Function

    <Fact>
    Public Sub Lists_ApplyEmployeeControlOnlyWhenSecurityIsOnAndNotSkipped()
        ' The same digits as the TimeEntry setting in the read tests, without the outer pipes.
        Dim noSkip = "1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|0|1"
        Using cn = db.Open()
            Activity.isSecurityOn = False : Expense.isSecurityOn = False
            Activity.TESecurity = noSkip : Expense.ELSecurity = noSkip
            Assert.Equal("A1,A2", Ids(Activity.GetActivity(cn, "E1", "", ""), "ActivityID"))
            Assert.Equal("X1,X2", Ids(Expense.GetExpense(cn, "E1", "", ""), "ExpID"))
            Assert.Equal("E1,E2", Ids(Employee.GetEmployee(cn, "E1", "", ""), "EmployeeID"))
            Activity.isSecurityOn = True : Expense.isSecurityOn = True
            ' With security on, E1 sees only the items in its EmployeeControl rows: A2 (type 2)
            ' and X2 (type 3).
            Assert.Equal("A2", Ids(Activity.GetActivity(cn, "E1", "", ""), "ActivityID"))
            Assert.Equal("X2", Ids(Expense.GetExpense(cn, "E1", "", ""), "ExpID"))
            Activity.TESecurity = GlobalProc.getDefaultSecuritySettings(EntityType.TimeEntry)
            ' With the default TimeEntry settings, both activities come back although security is
            ' still on.
            Assert.Equal("A1,A2", Ids(Activity.GetActivity(cn, "E1", "", ""), "ActivityID"))
            ' The Shared flags go back off; the security strings stay as set.
            Activity.isSecurityOn = False : Expense.isSecurityOn = False
        End Using
    End Sub

    <Fact>
    Public Sub SignIn_RefusesOtherProductsUnknownUsersAndWrongPasswords()
        Dim message As String = ""
        Using cn = db.Open()
            ' E1's Misc1 is 'WS1' and passes for "WS"; E2's 'XX1' is refused with the product
            ' message below.
            Assert.True(GlobalProc.IsWebUser("E1", "WS", message, cn))
            Assert.False(GlobalProc.IsWebUser("E2", "WS", message, cn))
            Assert.Equal("Status: E2 is not a web user of this product.", message)
            Assert.False(GlobalProc.IsWebUser("NOBODY", "WS", message, cn))
            Assert.Equal("Status: Invalid User ID.", message)
            Assert.True(GlobalProc.IsValidBQPassword("E1", "secret", message, cn))
            ' The password check tells upper and lower case apart, so "SECRET" fails.
            Assert.False(GlobalProc.IsValidBQPassword("E1", "SECRET", message, cn))
            Assert.Equal("Status: Invalid password.", message)
        End Using
    End Sub

    <Fact>
    Public Sub Security_IsReadPerEmployeeWithTheDefaultsAllowingEverything()
        Using cn = db.Open()
            ' With no SECURITY_ON row in Settings, security reads as off.
            Assert.False(GlobalProc.CheckIsSecurityOn(cn))
            db.Exec("INSERT INTO Settings (SettingName, SettingValue) VALUES ('SECURITY_ON', '1');" &
                    "INSERT INTO SecuritySettings (EmployeeID, SecurityType, SecuritySetting) VALUES ('E2', 8, '1|0|1')")
            Assert.True(GlobalProc.CheckIsSecurityOn(cn))
            ' E2's SecurityType 8 row is returned as stored; with no expense-log row for E2, the
            ' defaults come back.
            Assert.Equal("1|0|1", GlobalProc.getTimeEntrySecurity("E2", cn))
            Assert.Equal(GlobalProc.getDefaultSecuritySettings(EntityType.ExpenseLog), GlobalProc.getExpenseLogSecurity("E2", cn))
            ' Clears Settings so later tests see security off again; the SecuritySettings row
            ' remains.
            db.Exec("DELETE FROM Settings")
        End Using
    End Sub
End Class
