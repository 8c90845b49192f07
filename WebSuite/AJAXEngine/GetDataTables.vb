Imports System.Data.OleDb
Imports WebSuite.BQENUMS

Namespace AJAXEngine
    'The lists of the entry pages (projects, activities, expenses) in one "ID" column, honouring the project's
    'control lists, the employee's control lists and the manager setting
    Public Class GetDataTables
        ''' <summary>
        ''' GetDataTable runs its command on this connection without opening or closing it, so the
        ''' caller must supply a connection that is already open.
        ''' </summary>
        Private _cnGlobal As OleDbConnection
        Private _dbType As BQWS_DataBaseType

        Public Sub New(ByVal cnGlobal As OleDbConnection, ByVal pDataBaseType As BQWS_DataBaseType)
            _cnGlobal = cnGlobal
            _dbType = pDataBaseType
        End Sub

        Public Property CurrentProjectID As String = String.Empty
        Public Property CurrentUserLoggedIn As String = String.Empty
        Public Property EmpFilter As String = String.Empty
        ''' <summary>
        ''' EmpFilter takes effect only while this is True.
        ''' </summary>
        Public Property FiltersONOFF As Boolean
        ''' <summary>
        ''' Spliced as is into the SELECT list and given the alias ID, so it may be any column
        ''' expression of Project.
        ''' </summary>
        Public Property ProjectFieldNames As String = "ProjectID"
        ''' <summary>
        ''' Limits the rows copied into the result; the database still matches every qualifying row.
        ''' </summary>
        Public Property MaximumRecords As Integer = 1000
        Public Property ProjectControl As Boolean
        ''' <summary>
        ''' True by default, so employee control lists are ignored unless a caller sets this to
        ''' False.
        ''' </summary>
        Public Property SkipEmployeeControl As Boolean = True
        Public Property GetAllEmployeeData As Boolean
        Public Property EmployeeManagerSecurity As Boolean

        ''' <summary>
        ''' Builds one query for the requested table, narrows it with the control and filter
        ''' conditions, and copies up to MaximumRecords rows into a one-column table named WS; any
        ''' other table name returns Nothing.
        ''' </summary>
        Public Function GetDataTable(ByVal pTableName As BQWS_TableName, ByVal pStatus As BQWS_Status, ByVal pCallingPage As BQWS_CallingPage, ByVal pFilter As String) As DataTable
            Dim strSQL As String, strKey As String, iControlType As Integer
            Dim lstValues As New List(Of Object)
            Select Case pTableName
                Case BQWS_TableName.Projects
                    ' With Active, a NULL status counts as Active; Inactive picks every other
                    ' status.
                    strSQL = "SELECT " & ProjectFieldNames & " AS ID FROM Project WHERE " & _
                             If(pStatus = BQWS_Status.All, "1 = 1", "ISNULL(ProjectStatus, 'Active') " & If(pStatus = BQWS_Status.Active, "=", "<>") & " 'Active'")
                    strKey = "Project.ProjectID" : iControlType = BQWS_EmployeeControlType.Project
                Case BQWS_TableName.Activities
                    ' Each row is a single string of ID, description and B or NB joined by ' |. '.
                    ' For example, billable activity X described as Y gives 'X |. Y |. B'.
                    strSQL = "SELECT ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) AS ID FROM Activity WHERE " & StatusFilter(pStatus)
                    strKey = "Activity.ActivityID" : iControlType = BQWS_EmployeeControlType.Activity
                Case BQWS_TableName.Expenses
                    strSQL = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense WHERE " & StatusFilter(pStatus)
                    strKey = "Expense.ExpID" : iControlType = BQWS_EmployeeControlType.Expense
                Case Else
                    Return Nothing
            End Select
            'Activities and expenses of a project that has a control list of that kind: only the listed ones
            If ProjectControl AndAlso iControlType > 1 AndAlso CurrentProjectID <> "" Then
                ' A project with no ProjectControl rows of this type leaves the list open;
                ' otherwise only its listed IDs pass. Both placeholders take CurrentProjectID,
                ' which is why two values are added.
                strSQL &= " AND (NOT EXISTS (SELECT ControlID FROM ProjectControl WHERE ProjectID = ? AND ControlType = " & iControlType & ")" & _
                          " OR " & strKey & " IN (SELECT ControlID FROM ProjectControl WHERE ProjectID = ? AND ControlType = " & iControlType & "))"
                lstValues.AddRange({CurrentProjectID, CurrentProjectID})
            End If
            'Employee control: only the items assigned to the user; a manager may also use the projects he manages
            If Not SkipEmployeeControl Then
                ' The opening parenthesis stays open so the manager clause can join it with OR; it
                ' is closed after that optional clause.
                strSQL &= " AND (" & strKey & " IN (SELECT ControlID FROM EmployeeControl WHERE EmployeeID = ? AND ControlType = " & iControlType & ")"
                lstValues.Add(CurrentUserLoggedIn)
                If EmployeeManagerSecurity AndAlso pTableName = BQWS_TableName.Projects Then
                    strSQL &= " OR Project.EmployeeID = ?"
                    lstValues.Add(CurrentUserLoggedIn)
                End If
                strSQL &= ")"
            End If
            ' EmpFilter and pFilter are SQL conditions appended in parentheses, so each must be a
            ' valid expression over the selected table.
            If FiltersONOFF AndAlso EmpFilter <> "" Then strSQL &= " AND (" & EmpFilter & ")"
            If pFilter <> "" Then strSQL &= " AND (" & pFilter & ")"
            ' Sorts by the key column, so activities come in ActivityID order, not in the order of
            ' the composed string.
            strSQL &= " ORDER BY " & strKey

            Dim dtblList As New DataTable("WS")
            Using cmdList As New OleDbCommand(strSQL, _cnGlobal)
                For Each objValue As Object In lstValues
                    ' OleDb placeholders are positional, so values must go in the order their ?
                    ' marks appear; lstValues was filled in that order.
                    cmdList.Parameters.AddWithValue("?", objValue)
                Next
                dtblList.Columns.Add("ID", GetType(String))
                Dim drList As OleDbDataReader = cmdList.ExecuteReader()
                ' Read runs before the count test, so copying stops at MaximumRecords. With 1500
                ' matches and the default limit, rows 1001 onward are never copied.
                While drList.Read() AndAlso dtblList.Rows.Count < MaximumRecords
                    dtblList.Rows.Add(drList("ID"))
                End While
                drList.Close()
            End Using
            Return dtblList
        End Function

        Private Function StatusFilter(ByVal pStatus As BQWS_Status) As String
            ' All matches every row. Otherwise a NULL IsInActive counts as 0 (active), and
            ' Inactive picks any non-zero value.
            If pStatus = BQWS_Status.All Then Return "1 = 1"
            Return "ISNULL(IsInActive, 0) " & If(pStatus = BQWS_Status.Active, "=", "<>") & " 0"
        End Function
    End Class
End Namespace
