Imports System.Runtime.Serialization

'The JSON shapes that the mobile clients send and receive (members as BQOService sets and reads them)

<DataContract(Namespace:="")> _
Public Class ValidateUser
    ''' <summary>
    ''' DataMember without a Name uses the property name as the JSON key, so renaming any property
    ''' in this file changes what clients send or receive.
    ''' </summary>
    <DataMember()> Public Property UserID As String
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property TokenString As String
    <DataMember()> Public Property StatusMessage As String
End Class

''' <summary>
''' The empty DataContract namespace keeps these types out of any XML namespace; JSON output carries
''' no namespace either way.
''' </summary>
<DataContract(Namespace:="")> _
Public Class ActivityData
    <DataMember()> Public Property ActID As String
    <DataMember()> Public Property ActDesc As String
    <DataMember()> Public Property ActBillable As Integer
    <DataMember()> Public Property Message As String
End Class

<DataContract(Namespace:="")> _
Public Class ExpenseData
    <DataMember()> Public Property ExpID As String
    <DataMember()> Public Property ExpDesc As String
    <DataMember()> Public Property ExpBillable As Short
    <DataMember()> Public Property Message As String
End Class

<DataContract(Namespace:="")> _
Public Class ProjectData
    <DataMember()> Public Property ProjID As String
    <DataMember()> Public Property ProjName As String
    <DataMember()> Public Property ClientID As String
    ''' <summary>
    ''' Both flags are strings, unlike the numeric billable members of ActivityData and ExpenseData.
    ''' </summary>
    <DataMember()> Public Property IsTEProj As String
    <DataMember()> Public Property IsELProj As String
    <DataMember()> Public Property ProjStreet As String
    <DataMember()> Public Property ProjZip As String
    <DataMember()> Public Property Message As String
End Class

<DataContract(Namespace:="")> _
Public Class EmployeeData
    <DataMember()> Public Property EmpID As String
    <DataMember()> Public Property EmpLName As String
    <DataMember()> Public Property EmpFName As String
    ''' <summary>
    ''' Same column name as the EmpBillRate that Employee.GetEmployee selects and that
    ''' TimeEntry.Execute stores as TEBillRate.
    ''' </summary>
    <DataMember()> Public Property EmpBillRate As Decimal
    <DataMember()> Public Property EmpCostRate As Decimal
    <DataMember()> Public Property Message As String
End Class

<DataContract(Namespace:="")> _
Public Class TimeEntryData
    ''' <summary>
    ''' A GUID travels as a string in JSON; TimeEntry keeps it as text and rebuilds a Guid at every
    ''' database call.
    ''' </summary>
    <DataMember()> Public Property TEID As Guid
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ActivityID As String
    <DataMember()> Public Property TEHours As Decimal
    <DataMember()> Public Property TEDescription As String
    ''' <summary>
    ''' The JSON serializer writes a Date in the form /Date(milliseconds since 1970)/ with an
    ''' optional offset, which clients must parse and send back alike.
    ''' </summary>
    <DataMember()> Public Property TEDate As Date
    ''' <summary>
    ''' JSON true and false; TimeEntry stores a true flag as -1 and reads any nonzero value as true.
    ''' </summary>
    <DataMember()> Public Property TEBill As Boolean
    <DataMember()> Public Property TEOT As Boolean
    <DataMember()> Public Property IsApproved As Integer
    <DataMember()> Public Property TEBillStatus As String
    <DataMember()> Public Property Message As String
End Class

<DataContract(Namespace:="")> _
Public Class ExpenseLogData
    <DataMember()> Public Property ELID As Guid
    <DataMember()> Public Property ELDate As Date
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ExpID As String
    <DataMember()> Public Property ELUnits As Decimal
    <DataMember()> Public Property ELCost As Decimal
    ''' <summary>
    ''' ExpenseEntry computes ELCostAmt as ELUnits × ELCost and ELChgAmt as ELCostAmt × (1 +
    ''' ELMarkup / 100) unless a charge was given.
    ''' </summary>
    <DataMember()> Public Property ELCostAmt As Decimal
    <DataMember()> Public Property ELMarkup As Decimal
    <DataMember()> Public Property ELChgAmt As Decimal
    <DataMember()> Public Property ELDescription As String
    <DataMember()> Public Property ELBillable As Boolean
    <DataMember()> Public Property IsApproved As Integer
    ''' <summary>
    ''' ExpenseLog.GetExpenseLog returns the bill status as the text Billed or Not Billed in its
    ''' ELBilled column.
    ''' </summary>
    <DataMember()> Public Property ELBillStatus As String
    <DataMember()> Public Property Message As String
End Class

<DataContract(Namespace:="")> _
Public Class SaveTimeEntry
    <DataMember()> Public Property TEID As Guid
    <DataMember()> Public Property ToBeDeleted As Boolean
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ActivityID As String
    <DataMember()> Public Property TEDescription As String
    <DataMember()> Public Property TEHours As Decimal
    <DataMember()> Public Property TEDate As Date
    <DataMember()> Public Property TEBill As Boolean
    ''' <summary>
    ''' No member carries aHours or a bill rate; TimeEntry takes TEBillRate from the employee row at
    ''' each save.
    ''' </summary>
    <DataMember()> Public Property TEOT As Boolean
End Class

<DataContract(Namespace:="")> _
Public Class SaveExpenseEntry
    <DataMember()> Public Property ELID As Guid
    <DataMember()> Public Property ToBeDeleted As Boolean
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ExpID As String
    <DataMember()> Public Property ELDescription As String
    <DataMember()> Public Property ELUnits As Decimal
    <DataMember()> Public Property ELDate As Date
    ''' <summary>
    ''' ExpenseEntry treats a zero ELCost or ELChgAmt as not given and fills them from ExpCost and
    ''' from the cost amount with markup.
    ''' </summary>
    <DataMember()> Public Property ELCost As Decimal
    ''' <summary>
    ''' A percent: 20 raises a 37.50 cost amount to a 45.00 charge.
    ''' </summary>
    <DataMember()> Public Property ELMarkup As Decimal
    <DataMember()> Public Property ELChgAmt As Decimal
    ''' <summary>
    ''' No member for approval or reimbursement: ExpenseEntry derives ELPosted from the auto-approve
    ''' flags and Reimbursable from the expense row.
    ''' </summary>
    <DataMember()> Public Property ELBillable As Boolean
End Class

'TEID carries the ELID of an expense entry too
<DataContract(Namespace:="")> _
Public Class ReturnStatus
    <DataMember()> Public Property TEID As Guid
    <DataMember()> Public Property Message As String
End Class

'A new account for the online host
<DataContract(Namespace:="")> _
Public Class AccountData
    <DataMember()> Public Property CRMID As String
    <DataMember()> Public Property Email As String
    <DataMember()> Public Property FirstName As String
    <DataMember()> Public Property LastName As String
    <DataMember()> Public Property CompanyName As String
    <DataMember()> Public Property Phone As String
    <DataMember()> Public Property CountryName As String
    <DataMember()> Public Property IndustryName As String
End Class
