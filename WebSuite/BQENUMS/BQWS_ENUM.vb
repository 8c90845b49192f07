' Named integer codes used across the suite for database kind, page and control modes, status
' filters, tables, payments, comp-time periods, view choices and service types. Several enums
' reuse member names with different numbers, so convert between them by name rather than by value.
Namespace BQENUMS

Public Enum BQWS_DataBaseType
    MSAccess = 0
    SQL = 1
    MSDE = 2
End Enum

Public Enum BQWS_CallingPage
    TimeCardPage = 0
    ExpenseLogPage = 1
    SimpleTimeCardPage = 2
    ProjectControl = 3
    EmployeeConrol = 4
End Enum

Public Enum BQWS_FillGridAS
    Employee = 0
    Activity = 1
    Expense = 2
    Project = 3
End Enum

''' <summary>
''' Numbering starts at 1 here but at 0 in BQWS_FillGridAS, so Project is 4 here and 3 there.
''' </summary>
Public Enum BQWS_ProjectControlType
    Employee = 1
    Activity = 2
    Expense = 3
    Project = 4
End Enum

Public Enum BQWS_EmployeeControlType
    Project = 1
    Activity = 2
    Expense = 3
End Enum

Public Enum BQWS_Status
    Active = 0
    InActive = 1
    All = 2
End Enum

Public Enum BQWS_TableName
    Employees = 0
    Projects = 1
    Activities = 2
    Expenses = 3
    Vendors = 4
    EmpVen = 5
    Items = 6
    ControlActivity = 7
    ControlExpenses = 8
    ControlProject = 9
End Enum

''' <summary>
''' Since numbering starts at 1, an unset BQWS_PayMethod (value 0) matches no member.
''' </summary>
Public Enum BQWS_PayMethod
    Check = 1
    Cash = 2
    Credit = 3
    Writeoff = 4
    Other = 5
    Debit = 6
    Credit_Card = 7
    EFT = 8
    Money_Order = 9
    UseRetainer = 10
    NSF = 11
End Enum

Public Enum BQWS_CompTimeFrequency
    Daily = 0
    Weekly = 1
    BiWeekly = 2
    SemiMonthly = 3
    Monthly = 4
    Yearly = 5
End Enum

Public Enum BQWS_ViewBY
    Project = 1
    Client = 2
    Invoice = 3
    ReferenceNum = 4
End Enum

''' <summary>
''' The service a workflow row belongs to (WorkFlow.SrvcType).
''' </summary>
Public Enum BQWS_SrvcTypes
    TimeTracking = 1
    ExpenseLog = 2
End Enum

End Namespace
