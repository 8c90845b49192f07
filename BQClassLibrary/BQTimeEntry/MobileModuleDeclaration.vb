Namespace BQTimeEntry

    ''' <summary>
    ''' Each value is set explicitly, so stored numbers keep their meaning even if members are
    ''' reordered.
    ''' </summary>
    Public Enum CompTimeFrequency
        Daily = 0
        Weekly = 1
        BiWeekly = 2
        SemiMonthly = 3
        Monthly = 4
        Yearly = 5
    End Enum

    Public Enum DataBaseType
        MSAccess = 0
        SQL = 1
        MSDE = 2
        Oracle = 3
    End Enum
End Namespace
