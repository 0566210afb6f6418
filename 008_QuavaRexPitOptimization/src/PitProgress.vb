''' <summary>
''' Holds a stage label with completed and total counts for reporting progress.
''' </summary>
Public Class PitProgress
    Public Property Stage As String
    Public Property Completed As Integer
    Public Property Total As Integer
End Class
