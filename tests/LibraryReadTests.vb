Imports System.Data.SqlClient
Imports BQClassLibrary
Imports Xunit

Public Class LibraryReadTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly db As StandIn

    Public Sub New(ByVal fixture As StandIn)
        db = fixture
        ' xUnit builds a new instance for each test while the fixture's database lives on, so the
        ' rows go in only while Project is still empty.
        If db.Exec("SELECT COUNT(*) FROM Project") = 0 Then
            db.Exec("INSERT INTO Project (ProjectID, ProjectName, ClientID, LastUpdated) VALUES ('P1', 'Alpha', 'C1', '2026-01-10');" &
                    "INSERT INTO Project (ProjectID, ProjectName, ClientID, LastUpdated) VALUES ('P2', 'Beta', 'C1', '2026-03-10');" &
                    "INSERT INTO Project (ProjectID, ProjectName, ClientID) VALUES ('P3', 'Gamma', 'C2');" &
                    "INSERT INTO EmployeeControl (EmployeeID, ControlID, ControlType) VALUES ('E1', 'P2', 1);" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEHours, TEDate, TEBillStatus, LastUpdated) VALUES ('{11111111-0000-0000-0000-000000000001}', 'E1', 'P1', 'A1', 2.5, '2026-02-01', 'P', '2026-02-02');" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEHours, TEDate, TEBillStatus, LastUpdated) VALUES ('{11111111-0000-0000-0000-000000000002}', 'E1', 'P2', 'A1', 1, '2026-04-01', NULL, '2026-04-02');" &
                    "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEHours, TEDate) VALUES ('{11111111-0000-0000-0000-000000000003}', 'E2', 'P1', 'A1', 3, '2026-04-01');")
        End If
    End Sub

    Private Function Flags(ByVal dt As DataTable) As String
        ' Sorts by ProjectID and joins each row as ID=IsTEProj IsELProj, so "P1=01" means a time
        ' flag of 0 and an expense flag of 1.
        Return String.Join(",", dt.Select("", "ProjectID").Select(Function(r) r("ProjectID") & "=" & r("IsTEProj") & r("IsELProj")))
    End Function

    <Fact>
    Public Sub GetProject_WithSecurityOff_ListsEveryProjectForBoth()
        Project.isSecurityOn = False
        Using cn = db.Open()
            Assert.Equal("P1=11,P2=11,P3=11", Flags(Project.GetProject(cn, "E1", "", "")))
        End Using
    End Sub

    <Fact>
    Public Sub GetProject_WhenTimeEntryControlApplies_FlagsOnlyAssignedProjectsForTime()
        Project.isSecurityOn = True
        Project.TESecurity = "|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|0|1|"
        Project.ELSecurity = ""
        Using cn = db.Open()
            ' Only P2, which E1 holds through an EmployeeControl row of type 1, keeps the time
            ' flag; the expense flag stays 1 everywhere while ELSecurity is empty.
            Assert.Equal("P1=01,P2=11,P3=01", Flags(Project.GetProject(cn, "E1", "", "")))
        End Using
        ' isSecurityOn is Shared, so it is set back off for the tests that follow.
        Project.isSecurityOn = False
    End Sub

    <Fact>
    Public Sub GetProject_FiltersOnLastUpdatedAndWhereClause()
        Project.isSecurityOn = False
        Using cn = db.Open()
            ' P1 was last updated before the date and drops out; P3 has no LastUpdated and is
            ' still listed.
            Assert.Equal("P2=11,P3=11", Flags(Project.GetProject(cn, "E1", "2026-02-01", "")))
            Assert.Equal("P2=11", Flags(Project.GetProject(cn, "E1", "2026-02-01", "ProjectName = 'beta'")))
        End Using
    End Sub

    <Fact>
    Public Sub GetTimeEntry_ListsOnlyTheEmployeesEntriesWithBillStatus()
        Using cn = db.Open()
            Dim dt = TimeEntry.GetTimeEntry(cn, "E1", "", "")
            Dim rows = dt.Select("", "TEDate")
            Assert.Equal(2, rows.Length)
            ' Ordered by TEDate, the stored 'P' reads as "Billed" and the NULL status as "Not
            ' Billed"; E2's entry is left out.
            Assert.Equal("Billed", rows(0)("TEBillStatus"))
            Assert.Equal("Not Billed", rows(1)("TEBillStatus"))
            Assert.Equal(2.5D, CDec(rows(0)("TEHours")))
            Assert.Single(TimeEntry.GetTimeEntry(cn, "E1", "2026-03-01", "").Rows)
        End Using
    End Sub
End Class
