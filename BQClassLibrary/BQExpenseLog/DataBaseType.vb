Namespace BQExpenseLog
    ' Mobile Expense Log Element
    Public Enum DataBaseType
        MSAccess = 0         'DO NOT CHANGE THIS VALUE UNLESS YOU MAKE THE SAME CHANGE
        'IN YOUR GLOBAL.ASA FILE!
        SQL = 1
        MSDE = 2
        Oracle = 3
    End Enum

End Namespace
