' Builds the grids that link projects to employees, activities and expenses, and writes the user's
' assignment choices back. FillGrid picks one of four query builders. Each builder composes SQL
' from the inherited project or employee id, the assigned/unassigned switches and the ShowActive
' and ShowVendors flags, stores it in _SqlQuery, and hands it to a DL_ProjectControl that returns
' a paged DataTable. The two Save methods read the posted DataGrid row by row into assigned and
' unassigned id arrays and dispatch to one of six private routines. Each routine reads the
' existing ProjectControl or EmployeeControl rows of one control type, deletes those whose ids
' were unchecked, then inserts each checked row through a fresh DL_ProjectControl. Access branches
' use IIf and the others CASE WHEN, and every builder returns the same seven column names, though
' not always in the same order.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports WebSuite.BQWebSuite_Common
Imports WebSuite.BQENUMS

Namespace BQWebSuite_ProjectControl
    ''' <summary>
    ''' Business layer for the assignment grids. Ids, paging values, mode switches and _SqlQuery are
    ''' inherited members, so callers set them before FillGrid or a Save call, and results depend on
    ''' their values at that moment.
    ''' </summary>
    Public Class BL_ProjectControl
        Inherits Variables_ProjectControl

        Private strItemToAdd() As String
        ''' <summary>
        ''' Scratch list shared by the six save routines. Each routine sizes it to the unassigned
        ''' count, fills it with the ids that also exist in the control table, then trims it to that
        ''' count before deleting.
        ''' </summary>
        Private strItemToRemove() As String
        ''' <summary>
        ''' Read only by EmployeeQuery. False appends Employee.IsSub=0, so rows whose IsSub is not 0
        ''' are left out.
        ''' </summary>
        Private m_ShowVendors As Boolean = False
        ''' <summary>
        ''' Consulted by the query builders only when _ShowOnlyAssigned is set. True narrows
        ''' assigned rows to active ones; False appends the always-true (1=1) instead.
        ''' </summary>
        Private m_ShowActive As Boolean = False

        ''' <summary>
        ''' Used for the grid reads and for the ProjectControl lookups in the save routines. Deletes
        ''' and inserts go through a separate DL_ProjectControl that each save routine creates.
        ''' </summary>
        Private _obj_DL_ProjCtrl As DL_ProjectControl
        ''' <summary>
        ''' Same type as the project reader, used only for the EmployeeControl lookups that precede
        ''' deletes.
        ''' </summary>
        Private _obj_DL_EmpCtrl As DL_ProjectControl

        ''' <summary>
        ''' Stores the database type that each query builder checks to choose IIf syntax for Access
        ''' or CASE WHEN otherwise, and creates both readers up front.
        ''' </summary>
        Sub New(ByVal DataBaseType As BQWS_DataBaseType)
            Me._DatabaseType = DataBaseType
            Me._obj_DL_ProjCtrl = New DL_ProjectControl
            Me._obj_DL_EmpCtrl = New DL_ProjectControl
        End Sub

        ''' <summary>
        ''' Write-only, with no getter, so the flag is read only inside this class.
        ''' </summary>
        Public WriteOnly Property ShowVendors() As Boolean
            Set(ByVal Value As Boolean)
                Me.m_ShowVendors = Value
            End Set
        End Property

        ''' <summary>
        ''' Write-only switch for the active-only filter, which takes effect only in assigned mode.
        ''' </summary>
        Public WriteOnly Property ShowActive() As Boolean
            Set(ByVal Value As Boolean)
                Me.m_ShowActive = Value
            End Set
        End Property

        ''' <summary>
        ''' Doubles each single quote so a value can sit inside a '...' SQL literal, for example
        ''' O'Hara becomes O''Hara. _ProjectID and _EmployeeID pass through here wherever they are
        ''' concatenated into a query.
        ''' </summary>
        Private Shared Function SqlText(ByVal Value As String) As String
            Return Replace(Value, "'", "''")
        End Function

        ''' <summary>
        ''' Returns one page of the grid for the requested list, built by the matching query
        ''' builder. An Fg value outside the four handled cases returns Nothing. The page number,
        ''' page size and all-rows flag come from inherited members and go to the data layer
        ''' unchanged.
        ''' </summary>
        Public Function FillGrid(ByVal Fg As BQWS_FillGridAS) As DataTable
            FillGrid = Nothing
            If Fg = BQWS_FillGridAS.Employee Then
                ' The query builder runs first, as an argument, so _SqlQuery already holds the new
                ' text when GetDataTable executes it.
                FillGrid = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), Me.EmployeeQuery, Me._CurrentPage, Me._PageSize, Me._GetAllRows)
            ElseIf Fg = BQWS_FillGridAS.Project Then
                FillGrid = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), Me.ProjectQuery, Me._CurrentPage, Me._PageSize, Me._GetAllRows)
            ElseIf Fg = BQWS_FillGridAS.Activity Then
                FillGrid = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), Me.ActivityQuery, Me._CurrentPage, Me._PageSize, Me._GetAllRows)

                ' xA is Int16, so the index range is 0 to 32,767. An overflow past that is raised
                ' inside the Try and discarded by its Catch, leaving later rows unchanged.
                Dim xA As Int16
                Try
                    ' Column 4 is ControlBillable in every activity query (ItemID, Billable,
                    ' Item1, IsAssigned, ControlBillable, ...). In the default view it comes from
                    ' a correlated subquery and is NULL for activities with no control row, so it
                    ' is set to 0 here to give the bound checkbox a value. Any exception in the
                    ' loop, such as a Nothing table, is discarded and the table is returned as far
                    ' as it got.
                    For xA = 0 To FillGrid.Rows.Count - 1
                        If IsDBNull(FillGrid.Rows(xA).Item(4)) Then FillGrid.Rows(xA).Item(4) = 0
                    Next
                Catch ex As Exception
                End Try

            ElseIf Fg = BQWS_FillGridAS.Expense Then
                ' Expense queries also put ControlBillable at index 4, so the same null-to-0 pass
                ' applies.
                FillGrid = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), Me.ExpenseQuery, Me._CurrentPage, Me._PageSize, Me._GetAllRows)
                'set chekbox values
                Dim xA As Int16
                Try
                    For xA = 0 To FillGrid.Rows.Count - 1
                        If IsDBNull(FillGrid.Rows(xA).Item(4)) Then FillGrid.Rows(xA).Item(4) = 0
                    Next
                Catch ex As Exception
                End Try
            End If
        End Function

        ''' <summary>
        ''' Reads the posted grid into two arrays and passes them to the save routine for
        ''' ControlType. Returns True when a routine was called and False for any other control
        ''' type. Assumed layout per row: cell 0 holds the id as text, cells 2 and 4 hold the
        ''' assigned and billable checkboxes as their second child control, and cell 7 holds the
        ''' classification TextBox as its second child control.
        ''' </summary>
        Public Function SaveProjectControl(ByRef Grid As DataGrid, ByVal ControlType As BQWS_ProjectControlType) As Boolean

            Dim xChkBoxAssigned As CheckBox
            Dim dgItem As DataGridItem
            Dim xRowCount As Integer
            Dim xUnAsignedItemCount As Integer
            Dim IsSaved As Boolean
            ' Per assigned row: (r,0,0) is the id, (r,0,1) is billable as "-1" or "0", and (r,1,0)
            ' is the classification text; (r,1,1) is never written. Rows are packed from 0, so
            ' slots after the last checked row stay Nothing, and the save routines skip them.
            Dim strAssignedEmp(Grid.Items.Count - 1, 1, 1) As String
            ' Sized for the worst case, where every row is unchecked, then trimmed by the ReDim
            ' below.
            Dim strUnAssignedEmp(Grid.Items.Count - 1) As String

            For Each dgItem In Grid.Items
                ' The assignment checkbox; a row whose cell 2 has no CheckBox as its second
                ' control makes this CType throw.
                xChkBoxAssigned = CType(dgItem.Cells(2).Controls(1), CheckBox)
                If xChkBoxAssigned.Checked Then
                    strAssignedEmp(xRowCount, 0, 0) = dgItem.Cells(0).Text
                    xChkBoxAssigned = CType(dgItem.Cells(4).Controls(1), CheckBox)
                    ' CInt(True) is -1 and CInt(False) is 0, stored as the strings "-1" and "0".
                    ' The SQL Server queries compare ProjectControl.Billable with '-1' to match
                    ' this.
                    strAssignedEmp(xRowCount, 0, 1) = CInt(xChkBoxAssigned.Checked)
                    ' The classification is read for every checked row, but only
                    ' SaveEmployeeIntoProjectControl passes it on.
                    strAssignedEmp(xRowCount, 1, 0) = CType(dgItem.Cells(7).Controls(1), TextBox).Text
                    xRowCount += 1
                ElseIf xChkBoxAssigned.Checked = False Then
                    strUnAssignedEmp(xUnAsignedItemCount) = dgItem.Cells(0).Text
                    xUnAsignedItemCount += 1
                End If
            Next
            '------------ Redim the strAssigned( , , ) and  the strUnAssigned( ) arrays ---------------------------------
            ReDim Preserve strAssignedEmp(Grid.Items.Count - 1, 1, 1)
            ' Trims the unassigned list to its real length; with no unchecked rows the result is a
            ' zero-length array, which the save routines treat as nothing to remove. Example: 5
            ' rows with 3 checked gives a count of 2 and an array of length 2, while the assigned
            ' array keeps all 5 rows.
            ReDim Preserve strUnAssignedEmp(xUnAsignedItemCount - 1)
            '---------------------------- Insert queries -----------------------------------------
            If ControlType = BQWS_ProjectControlType.Employee Then
                ' ProjectControl rows for _ProjectID use ControlType 1 for employees, 2 for
                ' activities and 3 for expenses.
                SaveEmployeeIntoProjectControl(strAssignedEmp, strUnAssignedEmp)
                IsSaved = True
            ElseIf ControlType = BQWS_ProjectControlType.Activity Then
                SaveActivitiesIntoProjectControl(strAssignedEmp, strUnAssignedEmp)
                IsSaved = True
            ElseIf ControlType = BQWS_ProjectControlType.Expense Then
                SaveExpensesIntoProjectControl(strAssignedEmp, strUnAssignedEmp)
                IsSaved = True
            End If

            ' True only means a save routine was called and did not throw; it does not report how
            ' many rows changed.
            Return IsSaved
        End Function
        ''' <summary>
        ''' Mirror of SaveProjectControl for the employee side, writing EmployeeControl rows for the
        ''' current _EmployeeID. It reads no classification, so its assigned array is
        ''' two-dimensional.
        ''' </summary>
        Public Function SaveEmployeeControl(ByRef Grid As DataGrid, ByVal ControlType As BQWS_EmployeeControlType) As Boolean

            Dim xChkBoxAssigned As CheckBox
            Dim dgItem As DataGridItem
            Dim xRowCount As Integer
            Dim xUnAsignedItemCount As Integer
            Dim IsSaved As Boolean
            ' Per assigned row: (r,0) is the id and (r,1) is billable as "-1" or "0". Trailing
            ' slots after the last checked row stay Nothing.
            Dim strAssignedEmp(Grid.Items.Count - 1, 1) As String
            Dim strUnAssignedEmp(Grid.Items.Count - 1) As String

            For Each dgItem In Grid.Items
                xChkBoxAssigned = CType(dgItem.Cells(2).Controls(1), CheckBox)
                If xChkBoxAssigned.Checked Then
                    strAssignedEmp(xRowCount, 0) = dgItem.Cells(0).Text
                    xChkBoxAssigned = CType(dgItem.Cells(4).Controls(1), CheckBox)
                    strAssignedEmp(xRowCount, 1) = CInt(xChkBoxAssigned.Checked)
                    xRowCount += 1
                ElseIf xChkBoxAssigned.Checked = False Then
                    strUnAssignedEmp(xUnAsignedItemCount) = dgItem.Cells(0).Text
                    xUnAsignedItemCount += 1
                End If
            Next
            '------------ Redim the strAssigned( , ) and  the strUnAssigned( ) arrays ---------------------------------
            ReDim Preserve strAssignedEmp(Grid.Items.Count - 1, 1)
            ' As in SaveProjectControl, a grid with no unchecked rows gives a zero-length array
            ' here.
            ReDim Preserve strUnAssignedEmp(xUnAsignedItemCount - 1)
            '---------------------------- Insert queries -----------------------------------------
            If ControlType = BQWS_EmployeeControlType.Project Then
                ' Projects map to EmployeeControl type 1, activities to 2 and expenses to 3. Any
                ' other value saves nothing and returns False.
                SaveProjectIntoEmployeeControl(strAssignedEmp, strUnAssignedEmp)
                IsSaved = True
            ElseIf ControlType = BQWS_EmployeeControlType.Activity Then
                SaveActivitiesIntoEmployeeControl(strAssignedEmp, strUnAssignedEmp)
                IsSaved = True
            ElseIf ControlType = BQWS_EmployeeControlType.Expense Then
                SaveExpensesIntoEmployeeControl(strAssignedEmp, strUnAssignedEmp)
                IsSaved = True
            End If

            Return IsSaved
        End Function

        ''' <summary>
        ''' Builds the employee list for the current project. Assigned mode wins when both
        ''' _ShowOnlyAssigned and _ShowOnlyUnAssigned are set. The assigned branches end with a
        ''' dangling AND, and the others leave one parenthesis open; the tail below completes both,
        ''' so a branch and the tail must be changed together.
        ''' </summary>
        Private Function EmployeeQuery() As String
            Dim strEmpQuery As String
            If Me._DatabaseType = BQWS_DataBaseType.MSAccess Then
                If Me._ShowOnlyAssigned Then
                    ' The right join keeps every employee. The WHERE keeps rows whose
                    ' ProjectControl.ProjectID is this project or, because AND binds tighter than
                    ' OR, rows with a null ProjectID and ControlType 1. EClassification comes from
                    ' a correlated subquery on the same project.
                    strEmpQuery = "SELECT Employee.EmployeeID as ItemID,Employee.IsSub as Billable,'0'as ControlBillable, " & _
                       "Employee.EmpFName + '  ' + Employee.EmpLName as Item1," & _
                       "IIf(Employee.Status='Active',-1,0)AS IsActive,IIf((ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=1 ),True,False) AS IsAssigned," & _
                       "(SELECT Classification From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & _
                        "' AND Employee.EmployeeID=ProjectControl.ControlID ) AS EClassification " & _
                       "FROM ProjectControl RIGHT JOIN Employee ON ProjectControl.ControlID=Employee.EmployeeID WHERE " & _
                       " (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' OR ProjectControl.ProjectID IS NULL AND ProjectControl.ControlType=1) AND  "

                ElseIf Me._ShowOnlyUnAssigned Then
                    ' Active employees with no type-1 row for this project. IsAssigned is False in
                    ' both IIf arms, so every row comes back unchecked. EClassification falls back
                    ' to Employee.EmpTitle, since there is no control row to read.
                    strEmpQuery = "SELECT Employee.EmployeeID as ItemID,Employee.IsSub as Billable,'0'as ControlBillable, " & _
                    "Employee.EmpFName + '  ' + Employee.EmpLName as Item1," & _
                    "IIf(Employee.Status='Active',-1,0)AS IsActive,Employee.EmpTitle as EClassification," & _
                    " IIf( Employee.Status='Active',false,False) AS IsAssigned " & _
                    "FROM  Employee where " & _
                    "(Employee.EmployeeID  NOT IN (select  ProjectControl.ControlID " & _
                    "from ProjectControl WHERE (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=1 ))) AND " & _
                    "(Employee.STATUS='Active' "
                Else
                    ' All active employees. The right join can repeat an employee once per control
                    ' row, and DISTINCT collapses those copies because every selected value comes
                    ' from Employee or from per-employee subqueries. IsAssigned is -1 when a row
                    ' for this project exists and NULL otherwise.
                    strEmpQuery = "SELECT DISTINCT Employee.EmployeeID AS ITEMID,Employee.IsSub as Billable,'0'as ControlBillable, " & _
                         "Employee.EmpFName+'  '+Employee.EmpLName AS Item1," & _
                         "IIf(Employee.Status='Active',-1,0)AS IsActive,(SELECT -1 From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND Employee.EmployeeID=ProjectControl.ControlID ) AS IsAssigned," & _
                         " (SELECT Classification From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND Employee.EmployeeID=ProjectControl.ControlID ) AS EClassification " & _
                         "FROM ProjectControl RIGHT JOIN Employee ON ProjectControl.ControlID = Employee.EmployeeID  WHERE (Employee.STATUS='Active'"
                End If
            Else
                If Me._ShowOnlyAssigned Then
                    ' SQL Server form of the assigned query, where CASE WHEN yields -1 or 0 in
                    ' place of IIf.
                    strEmpQuery = "SELECT Employee.EmployeeID as ItemID,Employee.IsSub as Billable,'0'as ControlBillable, " & _
                       "Employee.EmpFName + '  ' + Employee.EmpLName as Item1," & _
                       " (CASE WHEN (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=1 ) THEN -1 ELSE 0 END) AS IsAssigned," & _
                       " (CASE WHEN (Employee.Status='Active')THEN -1 ELSE 0 END) AS IsActive,(SELECT Classification From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & _
                        "' AND Employee.EmployeeID=ProjectControl.ControlID ) AS EClassification " & _
                       "FROM ProjectControl RIGHT JOIN Employee ON ProjectControl.ControlID=Employee.EmployeeID WHERE " & _
                       " (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' OR ProjectControl.ProjectID IS NULL AND ProjectControl.ControlType=1) AND  "
                ElseIf Me._ShowOnlyUnAssigned Then
                    ' CASE returns 0 in both arms, so IsAssigned is 0 for every row. The
                    ' parenthesis opened before Employee.EmployeeID is left for the tail to close.
                    strEmpQuery = "SELECT Employee.EmployeeID as ItemID,Employee.IsSub as Billable,'0'as ControlBillable, " & _
                    "Employee.EmpFName + '  ' + Employee.EmpLName as Item1," & _
                    "(CASE WHEN (Employee.Status='Active')THEN 0 ELSE 0 END) AS IsAssigned, " & _
                    "(CASE WHEN (Employee.Status='Active')THEN -1 ELSE 0 END) AS IsActive,Employee.EmpTitle as EClassification " & _
                    " FROM  Employee where " & _
                    "(Employee.EmployeeID  NOT IN (select  ProjectControl.ControlID " & _
                    "from ProjectControl WHERE (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=1 )) AND " & _
                    "Employee.STATUS='Active'"

                Else
                    ' Same as the Access default query, except that IsActive uses CASE WHEN.
                    strEmpQuery = "SELECT DISTINCT Employee.EmployeeID AS ITEMID,Employee.IsSub as Billable,'0' as ControlBillable, " & _
                         "Employee.EmpFName +'  '+ Employee.EmpLName AS Item1," & _
                         " (SELECT -1 From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND Employee.EmployeeID=ProjectControl.ControlID ) AS IsAssigned," & _
                         " (CASE WHEN (Employee.Status='Active')THEN -1 ELSE 0 END) AS IsActive,(SELECT Classification From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & _
                          "' AND Employee.EmployeeID=ProjectControl.ControlID ) AS EClassification " & _
                         "FROM ProjectControl RIGHT JOIN Employee ON ProjectControl.ControlID = Employee.EmployeeID " & _
                          "WHERE (Employee.STATUS='Active' "
                End If
            End If

            ' Only assigned mode gets a filter here, which completes its trailing AND. Example:
            ' assigned mode with ShowActive True and ShowVendors False ends the WHERE with AND
            ' (Employee.STATUS='Active' AND Employee.IsSub=0).
            If Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strEmpQuery = strEmpQuery + "(Employee.STATUS='Active'"
            ElseIf Not Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strEmpQuery = strEmpQuery + "(1=1"
            End If

            ' Runs in every mode and supplies the closing parenthesis that each branch leaves
            ' open; with vendors shown it adds only " )".
            If Me.m_ShowVendors = False Then
                strEmpQuery = strEmpQuery + " AND Employee.IsSub=0)"
            Else
                strEmpQuery = strEmpQuery + " )"
            End If

            ' Kept in _SqlQuery as well as returned, so the last built text stays on the object.
            Me._SqlQuery = strEmpQuery

            Return Me._SqlQuery

        End Function

        ''' <summary>
        ''' Builds the activity list against ProjectControl for _ProjectID or against
        ''' EmployeeControl for _EmployeeID, both with ControlType 2, chosen by ControlStatus.
        ''' Unlike EmployeeQuery, the unassigned and default branches are complete statements; only
        ''' the assigned branches end in AND for the tail to finish.
        ''' </summary>
        Private Function ActivityQuery() As String
            ' Starts from the previous _SqlQuery, so a ControlStatus other than "Project" or
            ' "Employee" keeps that earlier text, with the assigned-mode tail appended if that
            ' mode is on.
            Dim strActQuery As String = Me._SqlQuery
            If Me._DatabaseType = BQWS_DataBaseType.MSAccess Then
                If ControlStatus = "Project" Then
                    If Me._ShowOnlyAssigned Then
                        ' The WHERE keeps only this project's type-2 control rows, so the right
                        ' join behaves like an inner join here. ControlBillable turns the stored
                        ' Billable into -1 or 0.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                        "IIf(ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "',True,False) AS IsAssigned, IIf(ProjectControl.Billable=True,-1,0) as ControlBillable,IIf(Activity.IsInActive=0,-1,0) AS IsActive,'' as EClassification " & _
                        "FROM ProjectControl RIGHT JOIN Activity ON ProjectControl.ControlID=Activity.ActivityID WHERE " & _
                        " (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=2) AND "

                    ElseIf Me._ShowOnlyUnAssigned Then
                        ' Active activities with no type-2 row for this project. IsAssigned is
                        ' False in both arms, and ControlBillable is the literal '0'.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                                      "IIf( ACTIVITY.IsInActive=0,false,False) AS IsAssigned,'0'as ControlBillable,IIf(Activity.IsInActive=0,-1,0) AS IsActive,'' as EClassification " & _
                                      " FROM  Activity where " & _
                                      "Activity.ActivityID  NOT IN (select  ProjectControl.ControlID " & _
                                      "from ProjectControl WHERE  ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=2 ) and ACTIVITY.IsInActive=0"
                    Else
                        ' Every active activity, with IsAssigned and ControlBillable read by
                        ' correlated subqueries. Both are NULL for activities this project lacks,
                        ' and FillGrid turns the NULL ControlBillable into 0.
                        strActQuery = "SELECT DISTINCT Activity.ActivityID AS ItemID,Activity.ActivityBillable AS Billable, Activity.ActivityDescription AS Item1," & _
                                      "(SELECT -1 From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=2 AND Activity.ActivityID=ProjectControl.ControlID ) AS IsAssigned," & _
                                      "(SELECT Billable From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=2 AND Activity.ActivityID=ProjectControl.ControlID ) AS ControlBillable," & _
                                      "IIf(Activity.IsInActive=0,-1,0) AS IsActive,'' as EClassification  " & _
                                      " FROM ProjectControl RIGHT JOIN Activity ON ProjectControl.ControlID = Activity.ActivityID WHERE (((Activity.IsInActive)=0));"
                    End If
                ElseIf ControlStatus = "Employee" Then
                    If Me._ShowOnlyAssigned Then
                        ' Employee-side copy of the assigned query, reading EmployeeControl rows
                        ' for _EmployeeID.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                        "IIf(EmployeeCOntrol.EmployeeID='" & SqlText(Me._EmployeeID) & "',True,False) AS IsAssigned, IIf(EmployeeCOntrol.Billable=True,-1,0) as ControlBillable,IIf(Activity.IsInActive=0,-1,0) AS IsActive,'' as EClassification   " & _
                    "FROM EmployeeControl  RIGHT JOIN Activity ON EmployeeControl.ControlID=Activity.ActivityID WHERE " & _
                        " (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=2) AND"

                    ElseIf Me._ShowOnlyUnAssigned Then
                        ' Active activities with no type-2 EmployeeControl row for this employee,
                        ' all marked unassigned.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                                      "IIf( ACTIVITY.IsInActive=0,false,False) AS IsAssigned,'0'as ControlBillable,IIf(Activity.IsInActive=0,-1,0) AS IsActive,'' as EClassification " & _
                                      " FROM  Activity where " & _
                                      "Activity.ActivityID  NOT IN (select  EmployeeControl.ControlID " & _
                                      "from EmployeeControl WHERE  EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=2 ) and ACTIVITY.IsInActive=0"
                    Else
                        ' All active activities, with this employee's assignment and billable
                        ' flag, or NULL where no row exists.
                        strActQuery = "SELECT DISTINCT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                                      "(SELECT -1 From EmployeeCOntrol WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=2 AND Activity.ActivityID=EmployeeControl.ControlID ) AS IsAssigned ," & _
                                      "(SELECT Billable From EmployeeCOntrol WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=2 AND Activity.ActivityID=EmployeeControl.ControlID ) AS ControlBillable," & _
                                      "IIf(Activity.IsInActive=0,-1,0) AS IsActive ,'' as EClassification From EmployeeCOntrol RIGHT JOIN Activity ON EmployeeControl.ControlID = Activity.ActivityID " & _
                                      "WHERE ACTIVITY.IsInActive=0"
                    End If

                End If
            Else
                If ControlStatus = "Project" Then
                    If Me._ShowOnlyAssigned Then
                        ' SQL Server assigned form. ProjectControl.Billable is compared with the
                        ' string '-1', matching the "-1" the save path stores.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                        "(CASE WHEN ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' THEN -1 ELSE 0 END) AS IsAssigned,(CASE WHEN ProjectControl.Billable='-1' THEN -1 ELSE 0 END) AS ControlBillable,(CASE WHEN (ACTIVITY.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive,'' as EClassification " & _
                        " FROM ProjectControl RIGHT JOIN Activity ON ProjectControl.ControlID=Activity.ActivityID WHERE " & _
                        " (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=2) AND"
                    ElseIf Me._ShowOnlyUnAssigned Then
                        ' CASE returns 0 in both arms, so every unassigned row is unchecked.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                                      "(CASE WHEN ACTIVITY.IsInActive=0 THEN 0 ELSE 0 END) AS IsAssigned,'0' as ControlBillable,(CASE WHEN (ACTIVITY.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive,'' as EClassification " & _
                                      " FROM  Activity where " & _
                                      "Activity.ActivityID  NOT IN (select  ProjectControl.ControlID " & _
                                      "from ProjectControl WHERE ( ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=2 )) and ACTIVITY.IsInActive=0"

                    Else
                        strActQuery = "SELECT DISTINCT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                         "(SELECT -1 From ProjectControl WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=2 AND Activity.ActivityID=ProjectControl.ControlID ) AS IsAssigned," & _
                         "(SELECT Billable From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=2 AND Activity.ActivityID=ProjectControl.ControlID ) AS ControlBillable," & _
                         "(CASE WHEN (ACTIVITY.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive,'' as EClassification  FROM ProjectControl RIGHT JOIN Activity ON ProjectControl.ControlID = Activity.ActivityID WHERE ACTIVITY.IsInActive=0"

                    End If
                ElseIf ControlStatus = "Employee" Then
                    If Me._ShowOnlyAssigned Then
                        ' Same shape as the project-side assigned query, but over EmployeeControl
                        ' and _EmployeeID.
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                        "(CASE WHEN EmployeeCOntrol.EmployeeID='" & SqlText(Me._EmployeeID) & "'THEN -1 ELSE 0 END) AS IsAssigned,(CASE WHEN EmployeeCOntrol.Billable='-1' THEN -1 ELSE 0 END) as ControlBillable,(CASE WHEN (ACTIVITY.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification " & _
                    " FROM EmployeeControl RIGHT JOIN Activity ON EmployeeControl.ControlID=Activity.ActivityID WHERE " & _
                        " (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=2) AND "
                    ElseIf Me._ShowOnlyUnAssigned Then
                        strActQuery = "SELECT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                        "(CASE WHEN ACTIVITY.IsInActive=0 THEN 0 ELSE 0 END) AS IsAssigned,'0'as ControlBillable,(CASE WHEN (ACTIVITY.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification  " & _
                         " FROM  Activity where " & _
                                      "Activity.ActivityID  NOT IN (select  EmployeeControl.ControlID " & _
                                      "from EmployeeControl WHERE  EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=2 ) and ACTIVITY.IsInActive=0"
                    Else
                        ' Default employee-side list in SQL Server syntax; the subqueries return
                        ' NULL for activities this employee lacks.
                        strActQuery = "SELECT DISTINCT Activity.ActivityID as ItemID,Activity.ActivityBillable as Billable, Activity.ActivityDescription as Item1, " & _
                       "(SELECT -1 From EmployeeCOntrol WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=2 AND Activity.ActivityID=EmployeeControl.ControlID ) AS IsAssigned ," & _
                       "(SELECT Billable From EmployeeCOntrol WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=2 AND Activity.ActivityID=EmployeeControl.ControlID ) AS ControlBillable," & _
                       "(CASE WHEN (ACTIVITY.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification  FROM EmployeeControl RIGHT JOIN Activity ON EmployeeControl.ControlID = Activity.ActivityID WHERE ACTIVITY.IsInActive=0"
                    End If

                End If
            End If
            ' In assigned mode, appends a complete condition after the trailing AND:
            ' (ACTIVITY.IsInActive=0) when ShowActive is set, otherwise (1=1), which keeps
            ' inactive activities too.
            If Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strActQuery = strActQuery + "(ACTIVITY.IsInActive=0)"
            ElseIf Not Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strActQuery = strActQuery + "(1=1)"
            End If
            Me._SqlQuery = strActQuery
            Return Me._SqlQuery

        End Function

        ''' <summary>
        ''' Same structure as ActivityQuery, over the Expense table with ControlType 3. The assigned
        ''' branches end in AND for the tail, and the other branches are complete.
        ''' </summary>
        Private Function ExpenseQuery() As String
            ' As in ActivityQuery, a ControlStatus matching neither value leaves the previous
            ' _SqlQuery text as the base.
            Dim strExpenseQuery As String = Me._SqlQuery

            If Me._DatabaseType = BQWS_DataBaseType.MSAccess Then
                If ControlStatus = "Project" Then
                    If Me._ShowOnlyAssigned Then
                        ' The WHERE limits rows to this project's type-3 control rows; IsAssigned
                        ' and ControlBillable become True/False and -1/0.
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                        "IIf(ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "',True,False)  AS IsAssigned,IIf(ProjectControl.Billable=True,-1,0) as ControlBillable,IIf(Expense.IsInActive=0,-1,0) AS IsActive ,'' as EClassification   " & _
                    "FROM ProjectControl RIGHT JOIN Expense ON ProjectControl.ControlID=Expense.ExpID WHERE " & _
                        " (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=3) AND  "
                    ElseIf Me._ShowOnlyUnAssigned Then
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                                        "IIf( Expense.IsInActive=0,false,False) AS IsAssigned,'0' as ControlBillable ,IIf(Expense.IsInActive=0,-1,0) AS IsActive ,'' as EClassification " & _
                                        " FROM  Expense where " & _
                                        "Expense.ExpID  NOT IN (select  ProjectControl.ControlID " & _
                                        "from ProjectControl WHERE  ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=3 ) and Expense.IsInActive=0"
                    Else
                        ' Default list of active expenses. Correlated subqueries give -1 and the
                        ' stored Billable for this project's type-3 rows, and NULL otherwise.
                        strExpenseQuery = "SELECT DISTINCT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                                          "(SELECT -1 From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=3 AND Expense.ExpID=ProjectControl.ControlID ) AS IsAssigned," & _
                                          "(SELECT Billable From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=3  AND Expense.ExpID=ProjectControl.ControlID ) AS ControlBillable,IIf(Expense.IsInActive=0,-1,0) AS IsActive ,'' as EClassification " & _
                                          " FROM ProjectControl RIGHT JOIN Expense ON ProjectControl.ControlID = Expense.ExpID WHERE Expense.IsInActive=0"

                    End If
                ElseIf ControlStatus = "Employee" Then
                    If Me._ShowOnlyAssigned Then
                        ' Employee-side assigned expenses, reading EmployeeControl rows of type 3
                        ' for _EmployeeID.
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                        "IIf(EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "',True,False)  AS IsAssigned,IIf(EmployeeControl.Billable=True,-1,0) as ControlBillable,IIf(Expense.IsInActive=0,-1,0) AS IsActive,'' as EClassification " & _
                        " FROM EmployeeControl RIGHT JOIN Expense ON EmployeeControl.ControlID=Expense.ExpID WHERE " & _
                             " (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=3) AND "
                    ElseIf Me._ShowOnlyUnAssigned Then
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                                        "IIf( Expense.IsInActive=0,false,False) AS IsAssigned, '0' as ControlBillable,IIf(Expense.IsInActive=0,-1,0) AS IsActive,'' as EClassification " & _
                                        " FROM  Expense where " & _
                                        "Expense.ExpID  NOT IN (select  EmployeeControl.ControlID " & _
                                        "from EmployeeControl WHERE  EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=3 ) and Expense.IsInActive=0"
                    Else
                        strExpenseQuery = "SELECT DISTINCT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                        "(SELECT -1 From EmployeeControl WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=3 AND Expense.ExpID=EmployeeControl.ControlID ) AS IsAssigned," & _
                        "(SELECT Billable From EmployeeControl WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=3 AND Expense.ExpID=EmployeeControl.ControlID ) AS ControlBillable,IIf(Expense.IsInActive=0,-1,0) AS IsActive,'' as EClassification " & _
                        " FROM EmployeeControl RIGHT JOIN Expense ON EmployeeControl.ControlID = Expense.ExpID WHERE Expense.IsInActive=0"
                    End If
                End If
            Else
                If ControlStatus = "Project" Then
                    If Me._ShowOnlyAssigned Then
                        ' SQL Server assigned form, again comparing Billable with the string '-1'.
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                        "(CASE WHEN ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "' THEN -1 ELSE 0 END)  AS IsAssigned,(CASE WHEN ProjectControl.Billable='-1' THEN -1 ELSE 0 END)  AS ControlBillable,(CASE WHEN (Expense.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification" & _
                        " FROM ProjectControl RIGHT JOIN Expense ON ProjectControl.ControlID=Expense.ExpID WHERE " & _
                        " (ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=3) AND "
                    ElseIf Me._ShowOnlyUnAssigned Then
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                        "(CASE WHEN Expense.IsInActive=0 THEN 0 ELSE 0 END) AS IsAssigned,'0' as ControlBillable,(CASE WHEN (Expense.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification" & _
                        " FROM  Expense where " & _
                                      "Expense.ExpID  NOT IN (select  ProjectControl.ControlID " & _
                                      "from ProjectControl WHERE  ProjectControl.ProjectID='" & SqlText(Me._ProjectID) & "'  AND ProjectControl.ControlType=3 ) and Expense.IsInActive=0"

                    Else
                        strExpenseQuery = "SELECT DISTINCT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                 "(SELECT -1 From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=3 AND Expense.ExpID=ProjectControl.ControlID ) AS IsAssigned," & _
                 "(SELECT Billable From ProjectCOntrol WHERE ProjectID='" & SqlText(Me._ProjectID) & "' AND ProjectControl.ControlType=3  AND Expense.ExpID=ProjectControl.ControlID ) AS ControlBillable,(CASE WHEN (Expense.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification  FROM ProjectControl RIGHT JOIN Expense ON ProjectControl.ControlID = Expense.ExpID WHERE Expense.IsInActive=0"

                    End If
                ElseIf ControlStatus = "Employee" Then
                    If Me._ShowOnlyAssigned Then
                        ' "- 1" with a space is still read by SQL as minus one, so ControlBillable
                        ' is -1 or 0 as in the other branches.
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                       "(CASE WHEN EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "' THEN -1 ELSE 0 END)  AS IsAssigned,(CASE WHEN EmployeeControl.Billable='-1' THEN - 1 ELSE 0 END)  AS ControlBillable,(CASE WHEN (Expense.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive,'' as EClassification " & _
                    " FROM EmployeeControl RIGHT JOIN Expense ON EmployeeControl.ControlID=Expense.ExpID WHERE " & _
                        " (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=3) AND "
                    ElseIf Me._ShowOnlyUnAssigned Then
                        strExpenseQuery = "SELECT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                        "(CASE WHEN Expense.IsInActive=0 THEN 0 ELSE 0 END) AS IsAssigned,'0' as ControlBillable,(CASE WHEN (Expense.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive,'' as EClassification " & _
                        " FROM  Expense where " & _
                                      "Expense.ExpID  NOT IN (select  EmployeeControl.ControlID " & _
                                      "from EmployeeControl WHERE  EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=3 ) and Expense.IsInActive=0"

                    Else
                        strExpenseQuery = "SELECT DISTINCT Expense.ExpID as ItemID,Expense.ExpBillable as Billable, Expense.ExpDescription as Item1, " & _
                                          "(SELECT -1 From EmployeeControl WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=3 AND Expense.ExpID=EmployeeControl.ControlID ) AS IsAssigned," & _
                     "(SELECT Billable From EmployeeControl WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=3 AND Expense.ExpID=EmployeeControl.ControlID ) AS ControlBillable,(CASE WHEN (Expense.IsInActive=0)THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification FROM EmployeeControl RIGHT JOIN Expense ON EmployeeControl.ControlID = Expense.ExpID WHERE Expense.IsInActive=0"
                    End If

                End If
            End If
            ' Completes the assigned branches, and other modes pass through unchanged. Example:
            ' assigned mode with ShowActive False gives ... AND (1=1).
            If Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strExpenseQuery = strExpenseQuery + "(Expense.IsInActive=0)"
            ElseIf Not Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strExpenseQuery = strExpenseQuery + "(1=1)"
            End If

            Me._SqlQuery = strExpenseQuery

            ' Returns the local string, which is the same text just stored in _SqlQuery.
            Return strExpenseQuery

        End Function

        ''' <summary>
        ''' Syncs the project's type-1 ProjectControl rows with the grid. Unchecked ids present in
        ''' the table are deleted, then each checked id is inserted with its classification.
        ''' Example: stored A and B with B and C unchecked gives one delete (B), then one insert per
        ''' checked row.
        ''' </summary>
        Private Sub SaveEmployeeIntoProjectControl(ByVal AssignedEmp(,,) As String, ByVal UnAssignedEmp() As String)
            Dim dtItemToRemove As DataTable = New DataTable 'emp id is the only key for employee
            Dim dr As DataRow
            Dim xRow As Integer
            Dim xItemCount As Integer
            ' Upper bound for the matches, since at most every unchecked id can be found.
            ReDim strItemToRemove(UnAssignedEmp.Length - 1)
            ' Reads the project's type-1 rows with the all-rows flag True, so paging does not cut
            ' the list.
            dtItemToRemove = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), "SELECT * FROM ProjectControl WHERE (ControlType=1 AND ProjectID='" & SqlText(Me._ProjectID) & "')", CurrentPage, PageSize, True)

            ' Walks the stored rows and looks each ControlID up among the unchecked ids. Exit For
            ' stops at the first hit, so each stored row adds at most one entry.
            For Each dr In dtItemToRemove.Rows
                For xRow = 0 To UnAssignedEmp.Length - 1
                    If UnAssignedEmp(xRow) = dr("ControlID") Then
                        strItemToRemove(xItemCount) = UnAssignedEmp(xRow)
                        xItemCount += 1
                        Exit For
                    End If
                Next
            Next

            ' Shrinks the list to the matches found; with none it becomes zero-length, and the
            ' delete block does nothing.
            ReDim Preserve strItemToRemove(xItemCount - 1)

            ' The writes go through their own data-layer object. DatabaseType and ConnectionString
            ' are set before GetConnection in every save routine, and ProjectID and ControlType
            ' stay on the object for each delete and insert below.
            Dim objDLProjectCtrl As DL_ProjectControl = New DL_ProjectControl
            With objDLProjectCtrl
                .DatabaseType = _DatabaseType
                .ConnectionString = _ConnectionString
                .GetConnection()
                .ProjectID = _ProjectID
                .ControlType = BQWS_ProjectControlType.Employee

                ' Three cases by count: one id deletes once, zero skips, and more than one deletes
                ' each in turn. Each delete uses the ControlID assigned just before it.
                If strItemToRemove.Length = 1 And strItemToRemove.Length > 0 Then
                    .ControlID = strItemToRemove(0)
                    .DeletePCItem()
                ElseIf strItemToRemove.Length = 0 Then
                ElseIf strItemToRemove.Length > 1 Then
                    For xRow = 0 To strItemToRemove.Length - 1
                        ' Each removed id is also appended to _SqlQuery as 'id',. The query
                        ' builders overwrite _SqlQuery, except ActivityQuery and ExpenseQuery when
                        ' ControlStatus is neither "Project" nor "Employee".
                        Me._SqlQuery = Me._SqlQuery + "'" & strItemToRemove(xRow) & "',"
                        .ControlID = strItemToRemove(xRow)
                        .DeletePCItem()
                    Next
                End If

                ' AssignedEmp is (n,2,2), so Length is 4n and Length/4 - 1 is the last row index.
                ' Example: a 5-row grid gives 20/4 - 1 = 4, so rows 0 to 4 are visited, including
                ' unchecked slots.
                For xRow = 0 To AssignedEmp.Length / 4 - 1
                    .ControlID = AssignedEmp(xRow, 0, 0)
                    ' Only ControlID and EClassification are set per row here; no billable value
                    ' is assigned for employees.
                    .EClassification = AssignedEmp(xRow, 1, 0)

                    ' Skips the Nothing slots left after the last checked row.
                    If Not .ControlID Is Nothing Then
                        .InsertPCItem()
                    End If
                Next
                If Not objDLProjectCtrl Is Nothing Then objDLProjectCtrl = Nothing
            End With
        End Sub

        ''' <summary>
        ''' EmployeeControl counterpart for projects. It deletes the unchecked projects this
        ''' employee holds as type-1 rows, then inserts each checked project id, setting no billable
        ''' or classification value.
        ''' </summary>
        Private Sub SaveProjectIntoEmployeeControl(ByVal AssignedEmp(,) As String, ByVal UnAssignedEmp() As String)
            Dim dtItemToRemove As DataTable = New DataTable 'emp id is the only key for employee
            Dim dr As DataRow
            Dim xRow As Integer
            Dim xItemCount As Integer
            ReDim strItemToRemove(UnAssignedEmp.Length - 1)
            ' Reads through the employee reader with the all-rows flag, as the project-side
            ' routines do with theirs.
            dtItemToRemove = Me._obj_DL_EmpCtrl.GetDataTable(GetConnection(), "SELECT * FROM EmployeeControl WHERE (ControlType=1 AND EmployeeID='" & SqlText(Me._EmployeeID) & "')", CurrentPage, PageSize, True)

            For Each dr In dtItemToRemove.Rows
                For xRow = 0 To UnAssignedEmp.Length - 1
                    If UnAssignedEmp(xRow) = dr("ControlID") Then
                        strItemToRemove(xItemCount) = UnAssignedEmp(xRow)
                        xItemCount += 1
                        Exit For
                    End If
                Next
            Next

            ReDim Preserve strItemToRemove(xItemCount - 1)

            Dim objDLProjectCtrl As DL_ProjectControl = New DL_ProjectControl
            With objDLProjectCtrl
                .DatabaseType = _DatabaseType
                .ConnectionString = _ConnectionString
                .GetConnection()
                .EmployeeID = _EmployeeID
                .EControlType = BQWS_EmployeeControlType.Project

                ' Same three-way delete as in SaveEmployeeIntoProjectControl, done through
                ' DeleteECItem with the EmployeeID and EControlType set above.
                If strItemToRemove.Length = 1 And strItemToRemove.Length > 0 Then
                    .ControlID = strItemToRemove(0)
                    .DeleteECItem()
                ElseIf strItemToRemove.Length = 0 Then
                ElseIf strItemToRemove.Length > 1 Then
                    For xRow = 0 To strItemToRemove.Length - 1
                        Me._SqlQuery = Me._SqlQuery + "'" & strItemToRemove(xRow) & "',"
                        .ControlID = strItemToRemove(xRow)

                        .DeleteECItem()
                    Next
                End If

                ' The two-dimensional array has Length 2n, so Length/2 - 1 is the last row.
                ' Example: 4 grid rows give 8/2 - 1 = 3.
                For xRow = 0 To AssignedEmp.Length / 2 - 1
                    .ControlID = AssignedEmp(xRow, 0)

                    If Not .ControlID Is Nothing Then
                        .InsertECItem()
                    End If
                Next
                If Not objDLProjectCtrl Is Nothing Then objDLProjectCtrl = Nothing
            End With

        End Sub

        ''' <summary>
        ''' Activity version of the ProjectControl sync. It works on type-2 rows, and each insert
        ''' also carries the billable flag from the grid.
        ''' </summary>
        Private Sub SaveActivitiesIntoProjectControl(ByVal AssignedActivities(,,) As String, ByVal UnAssignedActivities() As String)
            Dim dtItemToRemove As DataTable = New DataTable
            ReDim strItemToRemove(UnAssignedActivities.Length - 1)
            Dim dr As DataRow
            Dim xRow As Integer
            Dim xItemCount As Integer
            ' Runs before the Try, so a failure here also reaches the caller, before anything is
            ' changed.
            dtItemToRemove = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), "SELECT * FROM ProjectControl WHERE (ControlType=2 AND ProjectID='" & SqlText(Me._ProjectID) & "')", CurrentPage, PageSize, True)
            ' As in the other save routines, a failure reaches the caller. Rows already deleted or
            ' inserted before it stay as they are.
            Try

                For Each dr In dtItemToRemove.Rows
                    For xRow = 0 To UnAssignedActivities.Length - 1
                        If UnAssignedActivities(xRow) = dr("ControlID") Then
                            strItemToRemove(xItemCount) = UnAssignedActivities(xRow)
                            xItemCount += 1
                            Exit For
                        End If
                    Next
                Next

                ReDim Preserve strItemToRemove(xItemCount - 1)


                Dim objDLProjectCtrl As DL_ProjectControl = New DL_ProjectControl
                With objDLProjectCtrl
                    .ConnectionString = _ConnectionString
                    .DatabaseType = _DatabaseType
                    .GetConnection()
                    .ProjectID = _ProjectID
                    .ControlType = BQWS_ProjectControlType.Activity

                    ' One id deletes once, zero skips, and more deletes each in turn, all under
                    ' ControlType Activity.
                    If strItemToRemove.Length = 1 And strItemToRemove.Length > 0 Then
                        .ControlID = strItemToRemove(0)
                        .DeletePCItem()
                    ElseIf strItemToRemove.Length = 0 Then

                    ElseIf strItemToRemove.Length > 1 Then
                        For xRow = 0 To strItemToRemove.Length - 1
                            Me._SqlQuery = Me._SqlQuery + "'" & strItemToRemove(xRow) & "',"
                            .ControlID = strItemToRemove(xRow)
                            .DeletePCItem()
                        Next
                    End If

                    ' Rows run to the full grid size (Length/4); unchecked slots have a Nothing
                    ' ControlID and are skipped.
                    For xRow = 0 To AssignedActivities.Length / 4 - 1

                        .ControlID = AssignedActivities(xRow, 0, 0)
                        ' Billable is "-1" or "0", taken from CInt of the billable checkbox.
                        .Billable = AssignedActivities(xRow, 0, 1)

                        If Not .ControlID Is Nothing Then
                            .InsertPCItem()
                        End If
                    Next
                    If Not objDLProjectCtrl Is Nothing Then objDLProjectCtrl = Nothing
                End With
            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Activity sync on EmployeeControl for _EmployeeID with ControlType 2. Inserts carry the
        ''' billable flag from column 1 of each row.
        ''' </summary>
        Private Sub SaveActivitiesIntoEmployeeControl(ByVal AssignedActivities(,) As String, ByVal UnAssignedActivities() As String)
            Dim dtItemToRemove As DataTable = New DataTable
            ReDim strItemToRemove(UnAssignedActivities.Length - 1)
            Dim dr As DataRow
            Dim xRow As Integer
            Dim xItemCount As Integer
            ' Lists the employee's type-2 rows in full, so every stored activity can be matched
            ' against the unchecked ids.
            dtItemToRemove = Me._obj_DL_EmpCtrl.GetDataTable(GetConnection(), "SELECT * FROM EmployeeControl WHERE (ControlType=2 AND EmployeeID='" & SqlText(Me._EmployeeID) & "')", CurrentPage, PageSize, True)

            For Each dr In dtItemToRemove.Rows
                For xRow = 0 To UnAssignedActivities.Length - 1
                    If UnAssignedActivities(xRow) = dr("ControlID") Then
                        strItemToRemove(xItemCount) = UnAssignedActivities(xRow)
                        xItemCount += 1
                        Exit For
                    End If
                Next
            Next

            ReDim Preserve strItemToRemove(xItemCount - 1)

            Dim objDLProjectCtrl As DL_ProjectControl = New DL_ProjectControl
            With objDLProjectCtrl
                .ConnectionString = _ConnectionString
                .DatabaseType = _DatabaseType
                .GetConnection()
                .EmployeeID = _EmployeeID
                .EControlType = BQWS_EmployeeControlType.Activity

                If strItemToRemove.Length = 1 And strItemToRemove.Length > 0 Then
                    .ControlID = strItemToRemove(0)
                    .DeleteECItem()
                ElseIf strItemToRemove.Length = 0 Then

                ElseIf strItemToRemove.Length > 1 Then
                    For xRow = 0 To strItemToRemove.Length - 1
                        Me._SqlQuery = Me._SqlQuery + "'" & strItemToRemove(xRow) & "',"
                        .ControlID = strItemToRemove(xRow)
                        .DeleteECItem()
                    Next
                End If

                ' Visits Length/2 rows, as in SaveProjectIntoEmployeeControl, and skips Nothing
                ' slots below.
                For xRow = 0 To AssignedActivities.Length / 2 - 1

                    .ControlID = AssignedActivities(xRow, 0)
                    .Billable = AssignedActivities(xRow, 1)

                    If Not .ControlID Is Nothing Then

                        .InsertECItem()
                    End If
                Next

                If Not objDLProjectCtrl Is Nothing Then objDLProjectCtrl = Nothing
            End With
        End Sub

        ''' <summary>
        ''' Expense sync on ProjectControl with type 3. Unlike the activity routines, its
        ''' multi-delete loop leaves _SqlQuery untouched.
        ''' </summary>
        Private Sub SaveExpensesIntoProjectControl(ByVal AssignedExp(,,) As String, ByVal UnAssignedExp() As String)
            Dim dtItemToRemove As DataTable = New DataTable
            ReDim strItemToRemove(UnAssignedExp.Length - 1)
            Dim dr As DataRow
            Dim xRow As Integer
            Dim xItemCount As Integer
            ' Reads the project's type-3 rows with the all-rows flag, so every stored expense is
            ' considered for removal.
            dtItemToRemove = Me._obj_DL_ProjCtrl.GetDataTable(GetConnection(), "SELECT * FROM ProjectControl WHERE (ControlType=3 AND ProjectID='" & SqlText(Me._ProjectID) & "')", CurrentPage, PageSize, True)

            For Each dr In dtItemToRemove.Rows
                For xRow = 0 To UnAssignedExp.Length - 1
                    If UnAssignedExp(xRow) = dr("ControlID") Then
                        strItemToRemove(xItemCount) = UnAssignedExp(xRow)
                        xItemCount += 1
                        Exit For
                    End If
                Next
            Next

            ReDim Preserve strItemToRemove(xItemCount - 1)

            Dim objDLProjectCtrl As DL_ProjectControl = New DL_ProjectControl
            With objDLProjectCtrl
                .ConnectionString = _ConnectionString
                .DatabaseType = _DatabaseType
                .GetConnection()
                .ProjectID = _ProjectID
                .ControlType = BQWS_ProjectControlType.Expense

                If strItemToRemove.Length = 1 And strItemToRemove.Length > 0 Then
                    .ControlID = strItemToRemove(0)
                    .DeletePCItem()
                ElseIf strItemToRemove.Length = 0 Then

                ElseIf strItemToRemove.Length > 1 Then
                    For xRow = 0 To strItemToRemove.Length - 1
                        .ControlID = strItemToRemove(xRow)
                        .DeletePCItem()
                    Next
                End If

                ' Visits Length/4 rows, with billable taken from slot (r,0,1) as "-1" or "0".
                For xRow = 0 To AssignedExp.Length / 4 - 1

                    .ControlID = AssignedExp(xRow, 0, 0)
                    .Billable = AssignedExp(xRow, 0, 1)

                    If Not .ControlID Is Nothing Then
                        .InsertPCItem()
                    End If

                Next

                If Not objDLProjectCtrl Is Nothing Then objDLProjectCtrl = Nothing

            End With
        End Sub

        ''' <summary>
        ''' Expense sync on EmployeeControl with type 3, with the billable flag on each insert.
        ''' </summary>
        Private Sub SaveExpensesIntoEmployeeControl(ByVal AssignedExp(,) As String, ByVal UnAssignedExp() As String)
            Dim dtItemToRemove As DataTable = New DataTable
            ReDim strItemToRemove(UnAssignedExp.Length - 1)
            Dim dr As DataRow
            Dim xRow As Integer
            Dim xItemCount As Integer
            ' Reads the employee's type-3 rows in full before any delete.
            dtItemToRemove = Me._obj_DL_EmpCtrl.GetDataTable(GetConnection(), "SELECT * FROM EmployeeControl WHERE (ControlType=3 AND EmployeeID='" & SqlText(Me._EmployeeID) & "')", CurrentPage, PageSize, True)

            For Each dr In dtItemToRemove.Rows
                For xRow = 0 To UnAssignedExp.Length - 1
                    If UnAssignedExp(xRow) = dr("ControlID") Then
                        strItemToRemove(xItemCount) = UnAssignedExp(xRow)
                        xItemCount += 1
                        Exit For
                    End If
                Next
            Next

            ReDim Preserve strItemToRemove(xItemCount - 1)

            Dim objDLProjectCtrl As DL_ProjectControl = New DL_ProjectControl
            With objDLProjectCtrl
                .ConnectionString = _ConnectionString
                .DatabaseType = _DatabaseType
                .GetConnection()
                .EmployeeID = _EmployeeID
                .EControlType = BQWS_EmployeeControlType.Expense

                If strItemToRemove.Length = 1 And strItemToRemove.Length > 0 Then
                    .ControlID = strItemToRemove(0)
                    .DeleteECItem()
                ElseIf strItemToRemove.Length = 0 Then

                ElseIf strItemToRemove.Length > 1 Then
                    For xRow = 0 To strItemToRemove.Length - 1
                        .ControlID = strItemToRemove(xRow)
                        .DeleteECItem()
                    Next
                End If

                ' Visits Length/2 rows; slots past the last checked row hold Nothing and are
                ' skipped by the check below.
                For xRow = 0 To AssignedExp.Length / 2 - 1

                    .ControlID = AssignedExp(xRow, 0)
                    .Billable = AssignedExp(xRow, 1)

                    If Not .ControlID Is Nothing Then
                        .InsertECItem()
                    End If

                Next

                If Not objDLProjectCtrl Is Nothing Then objDLProjectCtrl = Nothing
            End With
        End Sub

        ''' <summary>
        ''' Builds the project list for the current employee from EmployeeControl type-1 rows. As in
        ''' EmployeeQuery, the assigned branches end in AND and the others leave a parenthesis open.
        ''' The tail adds the active filter, an optional owner filter, and the closing parenthesis
        ''' with ORDER BY, so the branches and the tail must stay in step.
        ''' </summary>
        Private Function ProjectQuery() As String
            Dim strProjectQuery As String
            If Me._DatabaseType = BQWS_DataBaseType.MSAccess Then
                If Me._ShowOnlyAssigned Then
                    ' Keeps rows for this employee or, because AND binds tighter than OR, rows
                    ' with a null EmployeeID and type 1. IsAssigned is True only where both the
                    ' employee and the type match.
                    strProjectQuery = "SELECT " + _
                       " Project.ProjectID AS ITEMID,'0'as Billable,'0'as ControlBillable," + _
                       "Project.ProjectName as Item1," + _
                       "IIf(Project.ProjectStatus='Active',-1,0)AS IsActive,'' as EClassification ," + _
                       "IIf((EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=1 ),True,False) AS IsAssigned " + _
                       "FROM " + _
                       " EmployeeControl RIGHT JOIN Project ON EmployeeControl.ControlID = Project.ProjectID WHERE " + _
                       " (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "' OR EmployeeControl.EmployeeID IS NULL AND EmployeeControl.ControlType=1) AND  "

                ElseIf Me._ShowOnlyUnAssigned Then
                    ' Active projects with no type-1 row for this employee; IsAssigned is False in
                    ' both IIf arms.
                    strProjectQuery = "SELECT " + _
                     " Project.ProjectID AS ITEMID,'0'as Billable,'0'as ControlBillable," + _
                     "Project.ProjectName as Item1," + _
                     "IIf(Project.ProjectStatus='Active',-1,0)AS IsActive,'' as EClassification ," + _
                     "IIf(Project.ProjectStatus='Active',false,False)AS IsAssigned " + _
                      "FROM Project where(Project.ProjectID NOT IN (select  EmployeeControl.ControlID " + _
                      "from EmployeeControl WHERE (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'AND EmployeeControl.ControlType=1 ))) AND " + _
                      "(Project.ProjectStatus='Active'"
                Else
                    ' All active projects. DISTINCT collapses the copies the right join makes, one
                    ' per EmployeeControl row of a project.
                    strProjectQuery = "SELECT DISTINCT" + _
                        " Project.ProjectID AS ITEMID,'0'as Billable,'0'as ControlBillable," + _
                        "Project.ProjectName AS Item1," + _
                        "IIf(Project.ProjectStatus='Active',-1,0)AS IsActive,'' as EClassification , (SELECT -1 From EmployeeControl WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=1 AND Project.ProjectID=EmployeeControl.ControlID ) AS IsAssigned " + _
                          "FROM EmployeeControl RIGHT JOIN Project ON EmployeeControl.ControlID = Project.ProjectID WHERE " + _
                          "(Project.ProjectStatus='Active'"
                End If
            Else
                If Me._ShowOnlyAssigned Then
                    ' SQL Server assigned form. Unlike the Access one, it keeps only rows for this
                    ' employee with type 1, with no null-id alternative.
                    strProjectQuery = "SELECT " + _
                        " Project.ProjectID AS ITEMID,'0'as Billable,'0'as ControlBillable," + _
                       "Project.ProjectName as Item1," + _
                       "(CASE WHEN (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=1 ) THEN - 1 ELSE 0 END) AS IsAssigned,(CASE WHEN (Project.ProjectStatus='Active')THEN -1 ELSE 0 END) AS IsActive ,'' as EClassification " + _
                       "FROM " + _
                       " EmployeeControl RIGHT JOIN Project ON EmployeeControl.ControlID = Project.ProjectID WHERE " + _
                       " (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'  AND EmployeeControl.ControlType=1) AND  "

                ElseIf Me._ShowOnlyUnAssigned Then
                    ' CASE returns 0 in both arms, so every unassigned project is unchecked.
                    strProjectQuery = "SELECT " + _
                       " Project.ProjectID AS ITEMID,'0'as Billable,'0'as ControlBillable," + _
                          "Project.ProjectName as Item1," + _
                          "(CASE WHEN (Project.ProjectStatus='Active')THEN 0 ELSE 0 END) AS IsAssigned,(CASE WHEN (Project.ProjectStatus='Active')THEN -1 ELSE 0 END) AS IsActive,'' as EClassification  " + _
                           "FROM Project where(Project.ProjectID NOT IN (select  EmployeeControl.ControlID " + _
                      "from EmployeeControl WHERE (EmployeeControl.EmployeeID='" & SqlText(Me._EmployeeID) & "'AND EmployeeControl.ControlType=1 ))) AND " + _
                      "(Project.ProjectStatus='Active'"
                Else
                    ' Default SQL Server list; IsAssigned is -1 from the subquery or NULL where
                    ' the employee has no type-1 row.
                    strProjectQuery = "SELECT DISTINCT" + _
                       " Project.ProjectID AS ITEMID,'0'as Billable,'0'as ControlBillable," + _
                       "Project.ProjectName AS Item1," + _
                        " (SELECT -1 From EmployeeControl WHERE EmployeeID='" & SqlText(Me._EmployeeID) & "' AND EmployeeControl.ControlType=1 AND Project.ProjectID=EmployeeControl.ControlID ) AS IsAssigned," + _
                         "(CASE WHEN (Project.ProjectStatus='Active')THEN -1 ELSE 0 END) AS IsActive,'' as EClassification  " + _
                       "FROM EmployeeControl RIGHT JOIN Project ON EmployeeControl.ControlID = Project.ProjectID WHERE " + _
                        "(Project.ProjectStatus='Active'"

                End If

            End If


            ' Example: assigned mode with ShowActive False appends (1=1, and the closing
            ' parenthesis comes with ORDER BY below.
            If Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strProjectQuery = strProjectQuery + "(Project.ProjectStatus='Active'"
            ElseIf Not Me.m_ShowActive And Me._ShowOnlyAssigned Then
                strProjectQuery = strProjectQuery + "(1=1"
            End If

            ' When _ViewAllProjects is 0, the list is limited to projects whose Project.EmployeeID
            ' equals the session's gs_UserID value; any other value lists every project. The
            ' condition goes inside the still-open parenthesis.
            If Me._ViewAllProjects = 0 Then
                strProjectQuery += " AND (Project.EmployeeID ='" & System.Web.HttpContext.Current.Session("gs_UserID") & "')"
            End If
            ' Closes the parenthesis left open by the branch or the tail. Example: default mode
            ' with _ViewAllProjects 0 and user U gives WHERE (Project.ProjectStatus='Active' AND
            ' (Project.EmployeeID ='U')) ORDER BY Project.ProjectID ASC.
            strProjectQuery += ") ORDER BY Project.ProjectID ASC "

            ' Stored on the object as well as returned, like the other builders.
            Me._SqlQuery = strProjectQuery
            Return Me._SqlQuery
        End Function

    End Class ' End Class

End Namespace
