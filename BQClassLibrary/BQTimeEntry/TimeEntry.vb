Imports System.Data.SqlClient

Namespace BQTimeEntry
    'A time entry that the mobile service inserts, updates and deletes
    Public Class TimeEntry
        ''' <summary>
        ''' Connection for Execute, DeleteTimeEntry and GetTimeEntryDetails; GetDataTable uses the
        ''' connection passed to it instead.
        ''' </summary>
        Private _cnGlobal As SqlConnection
        Private _dbType As DataBaseType

        Public Sub New(ByVal cnGlobal As SqlConnection, ByVal pDataBaseType As DataBaseType)
            _cnGlobal = cnGlobal
            _dbType = pDataBaseType
        End Sub

        ''' <summary>
        ''' Save, delete and load each turn this text into a Guid, so it must be valid GUID text or
        ''' a FormatException follows.
        ''' </summary>
        Public Property TEID As String = String.Empty
        Public Property EmployeeID As String = String.Empty
        Public Property ProjectID As String = String.Empty
        Public Property ActivityID As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property TEHours As Decimal
        ''' <summary>
        ''' Stored and loaded as given; nothing in this class derives it from TEHours.
        ''' </summary>
        Public Property aHours As Decimal
        Public Property TEDate As Date
        Public Property Billable As Boolean
        Public Property IsOverTime As Boolean
        ''' <summary>
        ''' Filled only by GetTimeEntryDetails from TEBillStatus; neither save statement writes that
        ''' column.
        ''' </summary>
        Public Property BillStatus As String = String.Empty
        ''' <summary>
        ''' Execute reads only EmpBillRate from the first row; without the table, or with a null
        ''' rate, TEBillRate is saved as 0.
        ''' </summary>
        Public Property EmployeeTable As DataTable
        Public Property ProjectTable As DataTable
        Public Property ActivityTable As DataTable
        Public Property ReturnMessage As String = String.Empty

        Public Function GetDataTable(ByVal cnGlobal As SqlConnection, ByVal pSQL As String, ByVal pPage As Integer, ByVal pPageSize As Integer, ByVal pMaxRecords As Integer, ByVal pGetAll As Boolean) As DataTable
            Return gf_GetPageSQL(cnGlobal, pSQL, pPage, pPageSize, pMaxRecords, pGetAll)
        End Function

        Private Function Execute(ByVal pSQL As String) As Integer
            Using cmdTE As New SqlCommand(pSQL, _cnGlobal)
                With cmdTE.Parameters
                    .AddWithValue("@TEID", New Guid(TEID))
                    .AddWithValue("@EmployeeID", EmployeeID)
                    .AddWithValue("@ProjectID", ProjectID)
                    .AddWithValue("@ActivityID", ActivityID)
                    .AddWithValue("@TEDate", TEDate)
                    .AddWithValue("@TEHours", TEHours)
                    .AddWithValue("@aHours", aHours)
                    .AddWithValue("@TEDescription", If(Description, String.Empty))
                    ' CShort(True) is -1 in Visual Basic, so TEBill and TEOT store -1 for true and
                    ' 0 for false.
                    .AddWithValue("@TEBill", CShort(Billable))
                    .AddWithValue("@TEOT", CShort(IsOverTime))
                    'The bill rate comes from the employee
                    .AddWithValue("@TEBillRate", CDec(gf_GetTableValue(EmployeeTable, "EmpBillRate", 0D)))
                    .AddWithValue("@LastUpdated", Now)
                End With
                Return cmdTE.ExecuteNonQuery()
            End Using
        End Function

        Private Function Save(ByVal pSQL As String) As Boolean
            Try
                ' Success text follows any run without an exception, even at 0 rows; the Boolean
                ' tells whether a row changed.
                Save = Execute(pSQL) > 0
                ReturnMessage = "Data saved successfully."
            Catch ex As Exception
                ' A bad TEID, a failed conversion or a database error ends up here as text.
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        Public Function InsertTimeEntry() As Boolean
            ' TEPosted is fixed at 0 here and absent from the update, so saving never posts a time
            ' entry, unlike expense entries whose ELPosted follows auto-approval.
            Return Save("INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, TEHours, aHours, TEDescription, TEBill, TEOT, TEPosted, TEBillRate, LastUpdated) " & _
                                          "VALUES (@TEID, @EmployeeID, @ProjectID, @ActivityID, @TEDate, @TEHours, @aHours, @TEDescription, @TEBill, @TEOT, 0, @TEBillRate, @LastUpdated)")
        End Function

        'pOriginalHours: the hours the entry held before this change
        Public Function UpdateTimeEntry(ByVal pOriginalHours As Double) As Boolean
            ' Overwrites every editable column from the properties, so load the rest with
            ' GetTimeEntryDetails first; TEPosted and TEBillStatus keep their stored values.
            Return Save("UPDATE TimeEntry SET EmployeeID = @EmployeeID, ProjectID = @ProjectID, ActivityID = @ActivityID, TEDate = @TEDate, TEHours = @TEHours, " & _
                                          "aHours = @aHours, TEDescription = @TEDescription, TEBill = @TEBill, TEOT = @TEOT, TEBillRate = @TEBillRate, LastUpdated = @LastUpdated WHERE TEID = @TEID")
        End Function

        ''' <summary>
        ''' Runs outside Save, so a bad TEID or a database error reaches the caller as an exception.
        ''' </summary>
        Public Sub DeleteTimeEntry()
            Using cmdTE As New SqlCommand("DELETE FROM TimeEntry WHERE TEID = @TEID", _cnGlobal)
                cmdTE.Parameters.AddWithValue("@TEID", New Guid(TEID))
                ReturnMessage = If(cmdTE.ExecuteNonQuery() > 0, "Data deleted successfully.", "Time entry not found.")
            End Using
        End Sub

        'Fill the entry from the database, BillStatus included
        Public Function GetTimeEntryDetails(ByVal pWhereClause As String) As Boolean
            ' Parentheses keep an OR in pWhereClause from widening the match beyond this TEID.
            Dim dtblTE As DataTable = gf_GetDataTableSQL("SELECT * FROM TimeEntry WHERE TEID = @TEID" & If(pWhereClause <> "", " AND (" & pWhereClause & ")", ""), _
                                                         _cnGlobal, New SqlParameter("@TEID", New Guid(TEID)))
            If dtblTE.Rows.Count = 0 Then
                ReturnMessage = "Time entry not found."
                Return False
            End If
            With dtblTE.Rows(0)
                EmployeeID = .Item("EmployeeID").ToString()
                ProjectID = .Item("ProjectID").ToString()
                ActivityID = .Item("ActivityID").ToString()
                Description = .Item("TEDescription").ToString()
                ' DBNull hours load as 0 and a null date as Date.MinValue, which a later
                ' UpdateTimeEntry would write back.
                TEHours = If(IsDBNull(.Item("TEHours")), 0D, .Item("TEHours"))
                aHours = If(IsDBNull(.Item("aHours")), 0D, .Item("aHours"))
                TEDate = If(IsDBNull(.Item("TEDate")), Date.MinValue, .Item("TEDate"))
                ' Any nonzero value counts as true, covering the -1 that CShort(True) writes.
                Billable = If(IsDBNull(.Item("TEBill")), False, CInt(.Item("TEBill")) <> 0)
                IsOverTime = If(IsDBNull(.Item("TEOT")), False, CInt(.Item("TEOT")) <> 0)
                BillStatus = .Item("TEBillStatus").ToString()
            End With
            Return True
        End Function
    End Class
End Namespace
