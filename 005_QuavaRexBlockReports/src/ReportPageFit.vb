''' <summary>
''' Integer-backed choice among three modes, stored as 0, 1 and 2.
''' </summary>
Public Enum ReportPageFit As Integer
    FullPage = 0
    PageWidth = 1
    Manual = 2
End Enum
