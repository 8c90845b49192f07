Imports System.Data.OleDb

Namespace BQExpenseLog
    'An expense entry of the WebSuite pages. The IDs of the project, employee and expense come from the tables
    'handed in (ProjectTable, EmployeeTable, ExpenseTable) when they hold a row; amounts are computed on saving.
    Public Class ExpenseEntry
        Private _cnGlobal As OleDbConnection
        Private _dbType As DataBaseType
        ''' <summary>
        ''' Loading writes this field directly, so reading a posted entry does not force
        ''' ApprovalStatus to 2.
        ''' </summary>
        Private _elPosted As Boolean
        ''' <summary>
        ''' These three are fallbacks, returned only while the matching table is Nothing or has no
        ''' rows.
        ''' </summary>
        Private _employeeID As String = String.Empty
        Private _projectID As String = String.Empty
        Private _expenseID As String = String.Empty

        Public _ELNewEntry As Boolean
        Public _EL_FromMobile As Boolean

        Public Sub New(ByVal cnGlobal As OleDbConnection, ByVal pDataBaseType As DataBaseType)
            _cnGlobal = cnGlobal
            _dbType = pDataBaseType
        End Sub

        ''' <summary>
        ''' Must be in GUID form, because Save and GetExpenseEntryDetails both convert it with New
        ''' Guid.
        ''' </summary>
        Public Property ELID As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Units As Decimal
        Public Property ELDate As Date
        Public Property ELCost As Decimal
        Public Property Markup As Decimal
        Public Property Billable As Boolean
        Public Property Reimbursable As Boolean
        Public Property Tax1 As Double
        Public Property Tax2 As Double
        Public Property Tax3 As Double
        Public Property ApprovalStatus As Integer
        Public Property ApprovedBy As String = String.Empty
        Public Property Memo As String
        Public Property ShowMemoOnJournal As Boolean
        Public Property ShowMemoOnInvoice As Boolean
        Public Property Other1 As String = String.Empty
        Public Property Other2 As String = String.Empty
        Public Property Other3 As String = String.Empty
        ''' <summary>
        ''' Stored through Val and CShort, so "1" is saved as 1 and non-numeric text as 0.
        ''' </summary>
        Public Property IsSub As String = "0"
        Public Property ELBilled As String = String.Empty
        Public Property EmployeeTable As DataTable
        Public Property ProjectTable As DataTable
        Public Property ExpenseTable As DataTable
        Public Property ReturnMessage As String = String.Empty

        'Approving an entry takes it out of the approval queue (status 2, approved)
        Public Property ELPosted As Boolean
            Get
                Return _elPosted
            End Get
            Set(ByVal Value As Boolean)
                ' Setting False leaves ApprovalStatus as it was.
                _elPosted = Value
                If Value Then ApprovalStatus = 2
            End Set
        End Property

        Public Property EmployeeID As String
            Get
                ' The table's first row wins over a value given to the setter, so a set ID is
                ' ignored while EmployeeTable holds a row.
                Return TableValue(EmployeeTable, "EmployeeID", _employeeID)
            End Get
            Set(ByVal Value As String)
                _employeeID = Value
            End Set
        End Property

        Public Property ProjectID As String
            Get
                Return TableValue(ProjectTable, "ProjectID", _projectID)
            End Get
            Set(ByVal Value As String)
                _projectID = Value
            End Set
        End Property

        Public Property ExpenseID As String
            Get
                Return TableValue(ExpenseTable, "ExpID", _expenseID)
            End Get
            Set(ByVal Value As String)
                _expenseID = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads the first row only; a DBNull cell becomes an empty string through ToString.
        ''' </summary>
        Private Shared Function TableValue(ByVal pTable As DataTable, ByVal pColumn As String, ByVal pDefault As String) As String
            If pTable Is Nothing OrElse pTable.Rows.Count = 0 Then Return pDefault
            Return pTable.Rows(0).Item(pColumn).ToString()
        End Function

        'pELID: the ID to give the new entry; a new one when empty
        Public Function InsertExpenseLog(ByVal pELID As String) As Boolean
            ' An empty pELID gets a fresh GUID string; a supplied one must be a GUID for Save to
            ' convert it.
            ELID = If(pELID <> "", pELID, Guid.NewGuid().ToString())
            ' ELID is last in the column list, matching the UPDATE's WHERE ELID = ?, so both
            ' statements share Save's single value order.
            Return Save("INSERT INTO ExpenseLog (EmployeeID, ProjectID, ExpID, ELDate, ELUnits, ELCost, ELCostAmt, ELMarkup, ELChgAmt, ELDescription, ELBillable, ELPosted, " & _
                        "Reimbursable, ApprovalStatus, ApprovedBy, ELTax1, ELTax2, ELTax3, ELMemo, ELMemoFlag, ShowMemoOnJournal, ShowMemoOnInvoice, Other1, Other2, Other3, IsSub, LastUpdated, ELID) " & _
                        "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)")
        End Function

        Public Function UpdateExpenseEntry() As Boolean
            ' When no row has this ELID, zero rows are affected and Save returns False with the
            ' not-found message.
            Return Save("UPDATE ExpenseLog SET EmployeeID = ?, ProjectID = ?, ExpID = ?, ELDate = ?, ELUnits = ?, ELCost = ?, ELCostAmt = ?, ELMarkup = ?, ELChgAmt = ?, " & _
                        "ELDescription = ?, ELBillable = ?, ELPosted = ?, Reimbursable = ?, ApprovalStatus = ?, ApprovedBy = ?, ELTax1 = ?, ELTax2 = ?, ELTax3 = ?, " & _
                        "ELMemo = ?, ELMemoFlag = ?, ShowMemoOnJournal = ?, ShowMemoOnInvoice = ?, Other1 = ?, Other2 = ?, Other3 = ?, IsSub = ?, LastUpdated = ? WHERE ELID = ?")
        End Function

        'Cost amount = units x cost; charge amount adds the markup (percent)
        Private Function Save(ByVal pSQL As String) As Boolean
            ' Example: 3 units at a cost of 20 give a cost amount of 60; with a markup of 10 the
            ' charge amount is 60 × 1.1 = 66.
            Dim decCostAmt As Decimal = Units * ELCost
            Try
                Using cmdEL As New OleDbCommand(pSQL, _cnGlobal)
                    ' The array order must match the ? marks of both statements exactly. CShort
                    ' turns True into -1 and False into 0. The memo flag is -1 when Memo holds
                    ' text, and a Nothing Memo is stored as NULL.
                    For Each objValue As Object In New Object() {EmployeeID, ProjectID, ExpenseID, ELDate, Units, ELCost, decCostAmt, Markup, decCostAmt * (1 + Markup / 100), _
                                                                 If(Description, ""), CShort(Billable), CShort(ELPosted), CShort(Reimbursable), ApprovalStatus, ApprovedBy, _
                                                                 Tax1, Tax2, Tax3, If(Memo, DBNull.Value), CShort(If(Memo, "") <> ""), CShort(ShowMemoOnJournal), CShort(ShowMemoOnInvoice), Other1, Other2, Other3, _
                                                                 CShort(Val(IsSub)), Now, New Guid(ELID)}
                        cmdEL.Parameters.AddWithValue("?", objValue)
                    Next
                    ' Assigning to Save sets the return value while the Using block still disposes
                    ' the command.
                    Save = cmdEL.ExecuteNonQuery() > 0
                End Using
                ReturnMessage = If(Save, "Data saved successfully.", "Expense entry not found.")
            Catch ex As Exception
                ' Any failure, including an ELID that is not a GUID, ends here, returning False
                ' with the exception text.
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        'Fill the entry from the database (pWhereClause: an extra condition)
        Public Function GetExpenseEntryDetails(ByVal pWhereClause As String) As Boolean
            Dim dtblEL As New DataTable
            ' The extra condition is ANDed in parentheses, so an entry that fails it is reported
            ' as not found.
            Using cmdEntry As New OleDbCommand("SELECT * FROM ExpenseLog WHERE ELID = ?" & If(pWhereClause <> "", " AND (" & pWhereClause & ")", ""), _cnGlobal)
                ' This method has no Try, so a FormatException from a non-GUID ELID reaches the
                ' caller.
                cmdEntry.Parameters.AddWithValue("?", New Guid(ELID))
                Using daEL As New OleDbDataAdapter(cmdEntry)
                    daEL.Fill(dtblEL)
                End Using
            End Using
            If dtblEL.Rows.Count = 0 Then
                ReturnMessage = "Expense entry not found."
                Return False
            End If
            With dtblEL.Rows(0)
                ' Only the backing fields are filled, so the ID properties still return table
                ' values while their tables hold rows.
                _employeeID = .Item("EmployeeID").ToString()
                _projectID = .Item("ProjectID").ToString()
                _expenseID = .Item("ExpID").ToString()
                Description = .Item("ELDescription").ToString()
                ' Val reads the text form, so a NULL column, whose text is empty, gives 0.
                Units = Val(.Item("ELUnits").ToString())
                ELCost = Val(.Item("ELCost").ToString())
                Markup = Val(.Item("ELMarkup").ToString())
                ' A NULL date leaves ELDate at its previous value.
                If Not IsDBNull(.Item("ELDate")) Then ELDate = .Item("ELDate")
                Billable = Val(.Item("ELBillable").ToString()) <> 0
                Reimbursable = Val(.Item("Reimbursable").ToString()) <> 0
                ApprovalStatus = Val(.Item("ApprovalStatus").ToString())
                ' Set through the field rather than ELPosted, so the stored ApprovalStatus loaded
                ' above is kept.
                _elPosted = Val(.Item("ELPosted").ToString()) <> 0
                ' A NULL memo becomes Nothing, which Save writes back as NULL, not as an empty
                ' string.
                Memo = If(IsDBNull(.Item("ELMemo")), Nothing, .Item("ELMemo").ToString())
                ELBilled = .Item("ELBilled").ToString()
            End With
            Return True
        End Function
    End Class
End Namespace
