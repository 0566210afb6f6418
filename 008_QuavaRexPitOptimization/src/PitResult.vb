''' <summary>
''' Bundles a Single array of values, an initially empty statistics list and the elapsed time.
''' </summary>
Public Class PitResult
    Public Property Values As Single()
    Public Property Statistics As New List(Of PitStatistics)
    Public Property Elapsed As TimeSpan
End Class
