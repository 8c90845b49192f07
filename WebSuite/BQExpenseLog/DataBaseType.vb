' Database kinds numbered as in BQWS_DataBaseType, plus Oracle at 3.
Namespace BQExpenseLog
#Region "Global Enum"

Public Enum DataBaseType
    MSAccess = 0
    SQL = 1
    MSDE = 2
    Oracle = 3
End Enum

#End Region
End Namespace
