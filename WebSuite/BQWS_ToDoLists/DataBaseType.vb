' Database kinds with the same numbers as BQWS_DataBaseType.
Namespace BQWS_ToDoLists
    Public Enum DataBaseType
        MSAccess = 0
        SQL = 1
        MSDE = 2
    End Enum

End Namespace
