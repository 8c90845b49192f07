Imports System.Data.SqlClient

Namespace BQExpenseLog
    'An expense entry that the mobile service inserts, updates and deletes
    Public Class ExpenseEntry
        ''' <summary>
        ''' Connection for Execute, DeleteExpenseEntry and GetExpenseEntryDetails; GetDataTable uses
        ''' the connection passed to it instead.
        ''' </summary>
        Private _cnGlobal As SqlConnection
        Private _dbType As DataBaseType

        Public Sub New(ByVal cnGlobal As SqlConnection, ByVal pDataBaseType As DataBaseType)
            _cnGlobal = cnGlobal
            _dbType = pDataBaseType
        End Sub

        ''' <summary>
        ''' Each save, delete and load builds a Guid from this text, so it must be GUID text or a
        ''' FormatException follows.
        ''' </summary>
        Public Property ELID As String = String.Empty
        Public Property EmployeeID As String = String.Empty
        Public Property ProjectID As String = String.Empty
        Public Property ExpenseID As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Units As Decimal
        Public Property ELDate As Date
        ''' <summary>
        ''' Zero means not given: Execute then stores the expense's ExpCost, or 0 when ExpenseTable
        ''' lacks it.
        ''' </summary>
        Public Property ELCost As Decimal
        Public Property Markup As Decimal
        ''' <summary>
        ''' Zero means not given: Execute then computes the charge from the cost amount and Markup.
        ''' </summary>
        Public Property ELChargeAmt As Decimal
        Public Property Billable As Boolean
        Public Property ELBilled As String = String.Empty
        ''' <summary>
        ''' One-row lookup tables read via gf_GetTableValue; a missing table gives Execute's
        ''' defaults: no auto-approval, zero cost, not reimbursable.
        ''' </summary>
        Public Property EmployeeTable As DataTable
        Public Property ProjectTable As DataTable
        Public Property ExpenseTable As DataTable
        Public Property ReturnMessage As String = String.Empty

        Public Function GetDataTable(ByVal cnGlobal As SqlConnection, ByVal pSQL As String, ByVal pPage As Integer, ByVal pPageSize As Integer, ByVal pMaxRecords As Integer, ByVal pGetAll As Boolean) As DataTable
            Return gf_GetPageSQL(cnGlobal, pSQL, pPage, pPageSize, pMaxRecords, pGetAll)
        End Function

        Private Function Execute(ByVal pSQL As String) As Integer
            'Cost from the expense when none is given; charge amount from cost and markup (percent) when none is given
            Dim decCost As Decimal = If(ELCost <> 0, ELCost, CDec(gf_GetTableValue(ExpenseTable, "ExpCost", 0D)))
            Dim decCostAmt As Decimal = Units * decCost
            ' Markup is a percent: 37.50 with Markup 20 gives 37.50 × 1.2 = 45.00; a nonzero
            ' ELChargeAmt is stored as given, whatever the cost and markup.
            Dim decChgAmt As Decimal = If(ELChargeAmt <> 0, ELChargeAmt, decCostAmt * (1 + Markup / 100))
            'Approved at once when the employee or the project approves expenses automatically
            Dim bolApproved As Boolean = CInt(gf_GetTableValue(EmployeeTable, "AutoApproveExpense", 0)) <> 0 _
                                         OrElse CInt(gf_GetTableValue(ProjectTable, "AutoApproveEL", 0)) <> 0
            Using cmdEL As New SqlCommand(pSQL, _cnGlobal)
                With cmdEL.Parameters
                    .AddWithValue("@ELID", New Guid(ELID))
                    .AddWithValue("@EmployeeID", EmployeeID)
                    .AddWithValue("@ProjectID", ProjectID)
                    .AddWithValue("@ExpID", ExpenseID)
                    .AddWithValue("@ELDate", ELDate)
                    .AddWithValue("@ELUnits", Units)
                    .AddWithValue("@ELCost", decCost)
                    .AddWithValue("@ELCostAmt", decCostAmt)
                    .AddWithValue("@ELMarkup", Markup)
                    .AddWithValue("@ELChgAmt", decChgAmt)
                    .AddWithValue("@ELDescription", If(Description, String.Empty))
                    ' CShort(True) is -1 in Visual Basic, so true flags reach the database as -1
                    ' and false ones as 0.
                    .AddWithValue("@ELBillable", CShort(Billable))
                    .AddWithValue("@ELPosted", CShort(bolApproved))
                    .AddWithValue("@Reimbursable", CShort(gf_GetTableValue(ExpenseTable, "Reimbursable", 0)))
                    ' Local time of this machine; gf_GetListSQL compares LastUpdated with the
                    ' client's lastupdated to send changed rows only.
                    .AddWithValue("@LastUpdated", Now)
                End With
                Return cmdEL.ExecuteNonQuery()
            End Using
        End Function

        Private Function Save(ByVal pSQL As String) As Boolean
            Try
                ' The message below is set whenever no exception occurs, even at 0 rows, so judge
                ' success by the Boolean.
                Save = Execute(pSQL) > 0
                ReturnMessage = "Data saved successfully."
            Catch ex As Exception
                ' A bad ELID, a failed conversion or a database error ends here as text instead of
                ' an exception.
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        Public Function InsertExpenseLog() As Boolean
            ' ELBilled is not in the column list, so the new row gets that column's default or
            ' NULL.
            Return Save("INSERT INTO ExpenseLog (ELID, EmployeeID, ProjectID, ExpID, ELDate, ELUnits, ELCost, ELCostAmt, ELMarkup, ELChgAmt, ELDescription, ELBillable, ELPosted, Reimbursable, LastUpdated) " & _
                                           "VALUES (@ELID, @EmployeeID, @ProjectID, @ExpID, @ELDate, @ELUnits, @ELCost, @ELCostAmt, @ELMarkup, @ELChgAmt, @ELDescription, @ELBillable, @ELPosted, @Reimbursable, @LastUpdated)")
        End Function

        Public Function UpdateExpenseEntry() As Boolean
            ' Rewrites every editable column from the current properties, so load the entry with
            ' GetExpenseEntryDetails before changing one field; ELBilled keeps its stored value.
            Return Save("UPDATE ExpenseLog SET EmployeeID = @EmployeeID, ProjectID = @ProjectID, ExpID = @ExpID, ELDate = @ELDate, ELUnits = @ELUnits, ELCost = @ELCost, " & _
                                             "ELCostAmt = @ELCostAmt, ELMarkup = @ELMarkup, ELChgAmt = @ELChgAmt, ELDescription = @ELDescription, ELBillable = @ELBillable, ELPosted = @ELPosted, " & _
                                             "Reimbursable = @Reimbursable, LastUpdated = @LastUpdated WHERE ELID = @ELID")
        End Function

        ''' <summary>
        ''' Runs outside Save, so a bad ELID or a database error propagates to the caller instead of
        ''' landing in ReturnMessage.
        ''' </summary>
        Public Sub DeleteExpenseEntry()
            Using cmdEL As New SqlCommand("DELETE FROM ExpenseLog WHERE ELID = @ELID", _cnGlobal)
                cmdEL.Parameters.AddWithValue("@ELID", New Guid(ELID))
                ReturnMessage = If(cmdEL.ExecuteNonQuery() > 0, "Data deleted successfully.", "Expense entry not found.")
            End Using
        End Sub

        'Fill the entry from the database, ELBilled included
        Public Function GetExpenseEntryDetails(ByVal pWhereClause As String) As Boolean
            ' The extra clause sits in parentheses so an OR inside it cannot widen the match
            ' beyond this ELID.
            Dim dtblEL As DataTable = gf_GetDataTableSQL("SELECT * FROM ExpenseLog WHERE ELID = @ELID" & If(pWhereClause <> "", " AND (" & pWhereClause & ")", ""), _
                                                         _cnGlobal, New SqlParameter("@ELID", New Guid(ELID)))
            If dtblEL.Rows.Count = 0 Then
                ReturnMessage = "Expense entry not found."
                Return False
            End If
            With dtblEL.Rows(0)
                EmployeeID = .Item("EmployeeID").ToString()
                ProjectID = .Item("ProjectID").ToString()
                ExpenseID = .Item("ExpID").ToString()
                Description = .Item("ELDescription").ToString()
                ' DBNull numbers load as 0 and a null date as Date.MinValue, values a later
                ' UpdateExpenseEntry would write back.
                Units = If(IsDBNull(.Item("ELUnits")), 0D, .Item("ELUnits"))
                ELCost = If(IsDBNull(.Item("ELCost")), 0D, .Item("ELCost"))
                Markup = If(IsDBNull(.Item("ELMarkup")), 0D, .Item("ELMarkup"))
                ELChargeAmt = If(IsDBNull(.Item("ELChgAmt")), 0D, .Item("ELChgAmt"))
                ELDate = If(IsDBNull(.Item("ELDate")), Date.MinValue, .Item("ELDate"))
                Billable = If(IsDBNull(.Item("ELBillable")), False, CInt(.Item("ELBillable")) <> 0)
                ELBilled = .Item("ELBilled").ToString()
            End With
            Return True
        End Function
    End Class
End Namespace
