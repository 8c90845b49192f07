Imports System.Data.OleDb
Imports WebSuite.BQENUMS

Namespace BQWS_TimeEntry
    'A time entry of the WebSuite pages (the mobile service's twin is BQClassLibrary.BQTimeEntry.TimeEntry)
    Public Class TimeEntry
        Private _cnGlobal As OleDbConnection
        Private _dbType As BQWS_DataBaseType

        Public Sub New(ByVal cnGlobal As OleDbConnection, ByVal pDataBaseType As BQWS_DataBaseType)
            _cnGlobal = cnGlobal
            _dbType = pDataBaseType
        End Sub

        ''' <summary>
        ''' Must be in GUID form, because Save and GetTimeEntryDetails convert it with New Guid.
        ''' </summary>
        Public Property TEID As String = String.Empty
        Public Property EmployeeID As String = String.Empty
        Public Property ProjectID As String = String.Empty
        Public Property ActivityID As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property TEHours As Decimal
        Public Property TEDate As Date
        Public Property Billable As Boolean
        Public Property IsOverTime As Boolean
        Public Property Approved As Boolean
        Public Property Memo As String = String.Empty
        Public Property BillStatus As String = String.Empty
        Public Property EmployeeTable As DataTable
        Public Property ReturnMessage As String = String.Empty

        'A new entry gets a new TEID; the bill rate comes from the employee
        Public Function InsertTimeEntry() As Boolean
            ' Always a fresh GUID, so a TEID set earlier is replaced and cannot be reused for an
            ' insert.
            TEID = Guid.NewGuid().ToString()
            ' TEID is the last parameter here, as in the UPDATE's WHERE clause, so both statements
            ' share Save's value order.
            Return Save("INSERT INTO TimeEntry (EmployeeID, ProjectID, ActivityID, TEDate, TEHours, aHours, TEDescription, TEBill, TEOT, TEPosted, TEMemo, TEBillRate, LastUpdated, TEID) " & _
                        "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)")
        End Function

        Public Function UpdateTimeEntry() As Boolean
            Return Save("UPDATE TimeEntry SET EmployeeID = ?, ProjectID = ?, ActivityID = ?, TEDate = ?, TEHours = ?, aHours = ?, TEDescription = ?, TEBill = ?, TEOT = ?, " & _
                        "TEPosted = ?, TEMemo = ?, TEBillRate = ?, LastUpdated = ? WHERE TEID = ?")
        End Function

        Private Function Save(ByVal pSQL As String) As Boolean
            ' The rate comes from the first row's EmpBillRate; it is 0 when there is no table or
            ' row, and a NULL cell also becomes 0 below.
            Dim objRate As Object = If(EmployeeTable Is Nothing OrElse EmployeeTable.Rows.Count = 0, 0, EmployeeTable.Rows(0).Item("EmpBillRate"))
            Try
                Using cmdTE As New OleDbCommand(pSQL, _cnGlobal)
                    ' TEHours is passed twice, filling both TEHours and aHours. Booleans go in
                    ' through CShort, so True is -1.
                    For Each objValue As Object In New Object() {EmployeeID, ProjectID, ActivityID, TEDate, TEHours, TEHours, Description, CShort(Billable), CShort(IsOverTime), _
                                                                 CShort(Approved), Memo, If(IsDBNull(objRate), 0, objRate), Now, New Guid(TEID)}
                        cmdTE.Parameters.AddWithValue("?", objValue)
                    Next
                    ' An update whose TEID matches no row affects zero rows, which yields False
                    ' and the not-found message.
                    Save = cmdTE.ExecuteNonQuery() > 0
                End Using
                ReturnMessage = If(Save, "Data saved successfully.", "Time entry not found.")
            Catch ex As Exception
                ' Any exception, including a TEID that is not a GUID, is reported through
                ' ReturnMessage, and the method returns False.
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        Public Sub DeleteTimeEntry(ByVal pTEID As Object)
            Using cmdTE As New OleDbCommand("DELETE FROM TimeEntry WHERE TEID = ?", _cnGlobal)
                ' pTEID may be any object whose text is a GUID; otherwise New Guid throws, and the
                ' exception reaches the caller.
                cmdTE.Parameters.AddWithValue("?", New Guid(pTEID.ToString()))
                ReturnMessage = If(cmdTE.ExecuteNonQuery() > 0, "Data deleted successfully.", "Time entry not found.")
            End Using
        End Sub

        'Fill the entry from the database, BillStatus included
        Public Function GetTimeEntryDetails(ByVal pWhereClause As String) As Boolean
            Dim dtblTE As New DataTable
            ' The extra condition is ANDed in parentheses, so an entry that fails it is reported
            ' as not found.
            Using cmdEntry As New OleDbCommand("SELECT * FROM TimeEntry WHERE TEID = ?" & If(pWhereClause <> "", " AND (" & pWhereClause & ")", ""), _cnGlobal)
                cmdEntry.Parameters.AddWithValue("?", New Guid(TEID))
                Using daEntry As New OleDbDataAdapter(cmdEntry)
                    daEntry.Fill(dtblTE)
                End Using
            End Using
            If dtblTE.Rows.Count = 0 Then
                ReturnMessage = "Time entry not found."
                Return False
            End If
            With dtblTE.Rows(0)
                EmployeeID = .Item("EmployeeID").ToString()
                ProjectID = .Item("ProjectID").ToString()
                ActivityID = .Item("ActivityID").ToString()
                Description = .Item("TEDescription").ToString()
                TEHours = Val(.Item("TEHours").ToString())
                ' A NULL date leaves TEDate at its previous value.
                If Not IsDBNull(.Item("TEDate")) Then TEDate = .Item("TEDate")
                Billable = Val(.Item("TEBill").ToString()) <> 0
                IsOverTime = Val(.Item("TEOT").ToString()) <> 0
                Approved = Val(.Item("TEPosted").ToString()) <> 0
                ' A NULL memo becomes an empty string here, while ExpenseEntry keeps Nothing for
                ' it.
                Memo = .Item("TEMemo").ToString()
                ' Only loading sets BillStatus; Save does not write it back.
                BillStatus = .Item("TEBillStatus").ToString()
            End With
            Return True
        End Function
    End Class
End Namespace
