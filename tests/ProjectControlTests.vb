Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WebSuite.BQENUMS
Imports WebSuite.BQWebSuite_ProjectControl
Imports Xunit

' Project and employee control (BL_ProjectControl) as a page calls it, against the stand-in database.
Public Class ProjectControlTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' A new instance is made for each test but the database is shared, so the rows go in only
        ' while Employee is empty.
        If db.Exec("SELECT COUNT(*) FROM Employee") = 0 Then
            db.Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpTitle, Status, IsSub) VALUES ('E1', 'Ann', 'Lee', 'Architect', 'Active', 0);" &
                    "INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpTitle, Status, IsSub) VALUES ('E2', 'Bob', 'Ray', 'Drafter', 'Active', 0);" &
                    "INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, Status, IsSub) VALUES ('V1', 'Vic', 'Vendor', 'Active', -1);" &
                    "INSERT INTO Project (ProjectID, ProjectName, ProjectStatus, EmployeeID) VALUES ('P1', 'Alpha', 'Active', 'E1');" &
                    "INSERT INTO Project (ProjectID, ProjectName, ProjectStatus, EmployeeID) VALUES ('P2', 'Beta', 'Active', 'E2');" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, IsInActive) VALUES ('A1', 'Design', -1, 0);" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, IsInActive) VALUES ('A2', 'Admin', 0, 0);" &
                    "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, IsInActive) VALUES ('A3', 'Old', 0, -1);" &
                    "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, IsInActive) VALUES ('X1', 'Mileage', -1, 0);" &
                    "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, IsInActive) VALUES ('X2', 'Meals', 0, 0);" &
                    "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Classification) VALUES ('P1', 'E1', 1, 'Lead');" &
                    "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Billable) VALUES ('P1', 'A1', 2, -1);" &
                    "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType) VALUES ('P1', 'X1', 3);" &
                    "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType) VALUES ('E1', 'P1', 1);" &
                    "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType, Billable) VALUES ('E1', 'A2', 2, -1);" &
                    "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType, Billable) VALUES ('E1', 'X2', 3, 0);")
        End If
    End Sub

    Private Function Control(ByVal status As String, ByVal projectID As String, ByVal employeeID As String) As BL_ProjectControl
        Return New BL_ProjectControl(BQWS_DataBaseType.SQL) With {.ConnectionString = "Provider=SQLOLEDB;" & db.ConnectionString, .ControlStatus = status,
                                                                 .ProjectID = projectID, .EmployeeID = employeeID, .ViewAllProjects = 1, .GetAllRows = True}
    End Function

    ' The list's rows as "ID:column value" in order, for one column.
    Private Function Rows(ByVal bl As BL_ProjectControl, ByVal kind As BQWS_FillGridAS, ByVal column As String,
                          Optional ByVal assigned As Boolean = False, Optional ByVal unassigned As Boolean = False) As String
        ' Both filters are set on every call, so a call that asks for neither lists assigned and
        ' unassigned items together.
        bl.ShowOnlyAssigned = assigned : bl.ShowOnlyUnAssigned = unassigned
        Dim dt = bl.FillGrid(kind)
        ' Rows are ordered by ItemID and DBNull is written as null, for example "E1:-1,E2:null".
        Return String.Join(",", dt.Select("", "ItemID").Select(Function(r) r("ItemID") & ":" & If(IsDBNull(r(column)), "null", CStr(r(column)))))
    End Function

    <Fact>
    Public Sub FillGrid_ForAProject_ListsAssignedUnassignedAndAllItems()
        Dim bl = Control("Project", "P1", "")
        ' E1 is assigned to P1 through ProjectControl with Classification 'Lead'.
        Assert.Equal("E1:Lead", Rows(bl, BQWS_FillGridAS.Employee, "EClassification", assigned:=True))
        Assert.Equal("E2:Drafter", Rows(bl, BQWS_FillGridAS.Employee, "EClassification", unassigned:=True))   ' vendors hidden
        ' In the full list, assigned rows carry IsAssigned -1 and the rest carry null.
        Assert.Equal("E1:-1,E2:null", Rows(bl, BQWS_FillGridAS.Employee, "IsAssigned"))
        bl.ShowVendors = True
        ' ShowVendors brings in V1, the employee with IsSub -1.
        Assert.Equal("E1:-1,E2:null,V1:null", Rows(bl, BQWS_FillGridAS.Employee, "IsAssigned"))

        ' A missing ControlBillable becomes 0; the inactive A3 is in no list.
        Assert.Equal("A1:-1", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable", assigned:=True))
        Assert.Equal("A2:0", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable", unassigned:=True))
        Assert.Equal("A1:-1,A2:0", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable"))
        ' X1's ProjectControl row has no Billable value, so it lists as 0, as does the unassigned
        ' X2.
        Assert.Equal("X1:0", Rows(bl, BQWS_FillGridAS.Expense, "ControlBillable", assigned:=True))
        Assert.Equal("X2:0", Rows(bl, BQWS_FillGridAS.Expense, "ControlBillable", unassigned:=True))
        Assert.Equal("X1:0,X2:0", Rows(bl, BQWS_FillGridAS.Expense, "ControlBillable"))
        Assert.Equal("X1:-1,X2:null", Rows(bl, BQWS_FillGridAS.Expense, "IsAssigned"))
    End Sub

    <Fact>
    Public Sub FillGrid_ForAnEmployee_ListsProjectsActivitiesAndExpensesPageByPage()
        ' Controlled by employee, E1's EmployeeControl rows assign P1, A2 (billable -1) and X2
        ' (billable 0).
        Dim bl = Control("Employee", "", "E1")
        Assert.Equal("P1:-1", Rows(bl, BQWS_FillGridAS.Project, "IsAssigned", assigned:=True))
        ' IsAssigned is 0 for P2 in the unassigned-only list but null in the full list below.
        Assert.Equal("P2:0", Rows(bl, BQWS_FillGridAS.Project, "IsAssigned", unassigned:=True))
        Assert.Equal("P1:-1,P2:null", Rows(bl, BQWS_FillGridAS.Project, "IsAssigned"))
        Assert.Equal("A2:-1", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable", assigned:=True))
        ' A1 is not assigned to E1, so it lists with billable 0 beside the assigned A2.
        Assert.Equal("A1:0,A2:-1", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable"))
        ' X2 is assigned to E1, so X1 is the only unassigned expense.
        Assert.Equal("X1:0", Rows(bl, BQWS_FillGridAS.Expense, "ControlBillable", unassigned:=True))

        ' With one row per page, page 1 holds the second project, P2, so pages count from 0 here.
        bl.GetAllRows = False : bl.PageSize = 1 : bl.CurrentPage = 1
        Assert.Equal("P2:null", Rows(bl, BQWS_FillGridAS.Project, "IsAssigned"))
    End Sub

    ' A grid laid out as BL_ProjectControl reads it: the ID in cell 0, the assigned and billable check boxes in
    ' cells 2 and 4, the classification in cell 7, each control the cell's second child. Rows: {ID, ticked, billable, classification}.
    Private Function Grid(ByVal ParamArray gridRows As Object()()) As DataGrid
        ' Binding the row arrays gives one DataGridItem per row; the cell text and control values
        ' are then set by hand.
        Dim dg As New DataGrid With {.AutoGenerateColumns = False, .DataSource = gridRows}
        For i = 0 To 7
            ' Cells 2 and 4 get check boxes and cell 7 a text box; the other cells hold only the
            ' literal.
            dg.Columns.Add(New TemplateColumn With {.ItemTemplate = New Cell(If(i = 2 OrElse i = 4, GetType(CheckBox), If(i = 7, GetType(TextBox), Nothing)))})
        Next
        dg.DataBind()
        For Each item As DataGridItem In dg.Items
            Dim row = gridRows(item.ItemIndex)
            item.Cells(0).Text = row(0)
            CType(item.Cells(2).Controls(1), CheckBox).Checked = row(1)
            CType(item.Cells(4).Controls(1), CheckBox).Checked = row(2)
            CType(item.Cells(7).Controls(1), TextBox).Text = row(3)
        Next
        Return dg
    End Function

    Private Class Cell
        Implements ITemplate
        Private ReadOnly kind As Type

        Public Sub New(ByVal kind As Type)
            Me.kind = kind
        End Sub

        Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
            ' The literal comes first, so the check box or text box is the cell's Controls(1), the
            ' index Grid fills and the save reads.
            container.Controls.Add(New LiteralControl(" "))
            If kind IsNot Nothing Then container.Controls.Add(Activator.CreateInstance(kind))
        End Sub
    End Class

    <Fact>
    Public Sub SaveProjectControl_StoresTickedRowsAndRemovesUntickedStoredOnes()
        ' P2 starts with E1 (classified 'Old'), E2, billable A2 and A3, and billable X2 stored.
        db.Exec("INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Classification) VALUES ('P2', 'E1', 1, 'Old');" &
                "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType) VALUES ('P2', 'E2', 1);" &
                "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Billable) VALUES ('P2', 'A2', 2, -1);" &
                "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Billable) VALUES ('P2', 'A3', 2, -1);" &
                "INSERT INTO ProjectControl (ProjectID, ControlID, ControlType, Billable) VALUES ('P2', 'X2', 3, -1);")
        Dim bl = Control("Project", "P2", "")
        ' E1 is ticked and stored again as Reviewer. E2 was stored and is now unticked, so it is
        ' removed. V1 was never stored and stays out.
        Assert.True(bl.SaveProjectControl(Grid({"E1", True, False, "Reviewer"}, {"E2", False, False, ""}, {"V1", False, False, ""}), BQWS_ProjectControlType.Employee))
        ' A1 is ticked and billable. A2 is unticked although its billable box is ticked, and A3 is
        ' unticked, so only A1 stays assigned.
        bl.SaveProjectControl(Grid({"A1", True, True, ""}, {"A2", False, True, ""}, {"A3", False, False, ""}), BQWS_ProjectControlType.Activity)
        ' X1, ticked without billable, stores 0; X2, ticked with billable, keeps -1.
        bl.SaveProjectControl(Grid({"X1", True, False, ""}, {"X2", True, True, ""}), BQWS_ProjectControlType.Expense)

        ' Vendors are shown so that any stored vendor row would appear in the check.
        bl.ShowVendors = True
        Assert.Equal("E1:Reviewer", Rows(bl, BQWS_FillGridAS.Employee, "EClassification", assigned:=True))
        Assert.Equal("A1:-1", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable", assigned:=True))
        Assert.Equal("X1:0,X2:-1", Rows(bl, BQWS_FillGridAS.Expense, "ControlBillable", assigned:=True))
    End Sub

    <Fact>
    Public Sub SaveEmployeeControl_StoresTickedRowsAndRemovesUntickedStoredOnes()
        ' E2 starts with P2, A1 (billable 0) and A2 (billable -1) stored.
        db.Exec("INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType) VALUES ('E2', 'P2', 1);" &
                "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType, Billable) VALUES ('E2', 'A1', 2, 0);" &
                "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType, Billable) VALUES ('E2', 'A2', 2, -1);")
        Dim bl = Control("Employee", "", "E2")
        ' P1 is ticked and added; P2 is unticked and removed.
        Assert.True(bl.SaveEmployeeControl(Grid({"P1", True, False, ""}, {"P2", False, False, ""}), BQWS_EmployeeControlType.Project))
        ' A1 is ticked with billable, so its stored 0 becomes -1; A2 is unticked and removed.
        bl.SaveEmployeeControl(Grid({"A1", True, True, ""}, {"A2", False, False, ""}), BQWS_EmployeeControlType.Activity)
        bl.SaveEmployeeControl(Grid({"X1", True, False, ""}, {"X2", True, True, ""}), BQWS_EmployeeControlType.Expense)

        Assert.Equal("P1:-1", Rows(bl, BQWS_FillGridAS.Project, "IsAssigned", assigned:=True))
        Assert.Equal("A1:-1", Rows(bl, BQWS_FillGridAS.Activity, "ControlBillable", assigned:=True))
        Assert.Equal("X1:0,X2:-1", Rows(bl, BQWS_FillGridAS.Expense, "ControlBillable", assigned:=True))
    End Sub

    <Fact>
    Public Sub SaveEmployeeControl_OnALaterPage_RemovesTheUntickedStoredItem()
        ' K01 has no Employee row; one multi-row insert gives it two projects.
        db.Exec("INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType) VALUES ('K01', 'P1', 1), ('K01', 'P2', 1);")
        Dim bl = Control("Employee", "", "K01")
        ' The object is on page 1 with two rows a page, while the grid holds only P2, unticked;
        ' the stored P2 row must go all the same.
        bl.GetAllRows = False : bl.PageSize = 2 : bl.CurrentPage = 1
        bl.SaveEmployeeControl(Grid({"P2", False, False, ""}), BQWS_EmployeeControlType.Project)
        ' Only P2 is counted, since P1 was not in the grid.
        Assert.Equal(0, db.Exec("SELECT COUNT(*) FROM EmployeeControl WHERE EmployeeID = 'K01' AND ControlID = 'P2'"))
    End Sub
End Class
