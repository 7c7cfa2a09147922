''' <summary>
''' Names three application kinds; members take default Integer values 0, 1 and 2 in declared order.
''' </summary>
Public Enum MSApplications
    WORD
    ACCESS
    EXCEL
End Enum
