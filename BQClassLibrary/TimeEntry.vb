Imports System.Data.SqlClient
''' <summary>
''' Holds one time entry's fields. GetTimeEntry returns raw rows as a DataTable rather than
''' TimeEntry objects.
''' </summary>
Public Class TimeEntry
    Private _teid As Guid = Guid.Empty
    Private _employeeid As String = String.Empty
    Private _projectid As String = String.Empty
    Private _activityid As String = String.Empty
    Private _tehours As Decimal = 0
    Private _tedescription As String = String.Empty
    ''' <summary>
    ''' Date.MinValue marks a date that has not been set.
    ''' </summary>
    Private _tedate As Date = Date.MinValue
    Private _tobedeleted As Boolean = False

    Public Sub New()
    End Sub
    Public Sub New(ByVal teid As Guid)
        _teid = teid
    End Sub
    Public Property TEID() As Guid
        Get
            Return _teid
        End Get
        Set(ByVal Value As Guid)
            _teid = Value
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            Return _employeeid
        End Get
        Set(ByVal Value As String)
            _employeeid = Value
        End Set
    End Property
    Public Property ProjectID() As String
        Get
            Return _projectid
        End Get
        Set(ByVal Value As String)
            _projectid = Value
        End Set


    End Property
    Public Property ActivityID() As String
        Get
            Return _activityid
        End Get
        Set(ByVal Value As String)
            _activityid = Value
        End Set


    End Property
    Public Property TEHours() As Decimal
        Get
            Return _tehours
        End Get
        Set(ByVal Value As Decimal)
            _tehours = Value
        End Set
    End Property
    Public Property TEDate() As Date
        Get
            Return _tedate
        End Get
        Set(ByVal Value As Date)
            _tedate = Value
        End Set
    End Property
    Public Property TEDescription() As String
        Get
            Return _tedescription
        End Get
        Set(ByVal Value As String)
            _tedescription = Value
        End Set


    End Property
    Public Property ToBeDeleted() As Boolean
        Get
            Return _tobedeleted
        End Get
        Set(ByVal Value As Boolean)
            _tobedeleted = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the employee's time entries. The rows can be limited to those changed after
    ''' pLastUpdated or never stamped, and further to an extra SQL condition.
    ''' </summary>
    Public Shared Function GetTimeEntry(ByVal cnGlobal As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        Dim dtblTimeEntry As DataTable
        Dim strSQL As String
        Try
            'Build SQL Statement
            strSQL = "SELECT TEID, EmployeeID, ProjectID,ActivityID,TEHours,TEDescription,TEDate, TEBill, TEOT, TEPosted,"
            ' Billing status is turned into text in the query: 'P' gives Billed, and any other
            ' value, including NULL, gives Not Billed.
            strSQL &= " TEBillStatus = CASE " & _
                                 " WHEN TEBillStatus = 'P' THEN 'Billed' " & _
                                 " ELSE 'Not Billed' END "
            strSQL &= " FROM TimeEntry "
            ' The employee filter is always present, so every later condition is joined with AND
            ' rather than opening a WHERE.
            strSQL &= "WHERE (EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') "
            If pLastUpdated <> "" Then
                ' Rows with a NULL LastUpdated are kept alongside newer ones. Quotes in the value
                ' are doubled, but its format must still suit the column.
                strSQL &= "AND  ((LastUpdated > '" & Replace(pLastUpdated, "'", "''") & "') OR (LastUpdated IS NULL)) "
            End If
            If pWhereClause <> "" Then
                strSQL &= "AND "
                ' pWhereClause is inserted as written and must be a complete SQL condition on
                ' TimeEntry columns.
                strSQL &= "(" & pWhereClause & ");"
            End If

            'now execute the statement and get Tentry table
            dtblTimeEntry = GlobalProc.gf_GetDataTableSQL(strSQL, cnGlobal)
            Return dtblTimeEntry
        Catch ex As Exception
            ' Rethrows unchanged, so the caller sees the original error and stack trace.
            Throw
        End Try

    End Function

End Class
