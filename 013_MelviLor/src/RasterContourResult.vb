' Holds contour line segments together with the number of levels.
Imports GarmeRen

Public NotInheritable Class RasterContourResult
    Public ReadOnly Property Segments As New List(Of LineSegment)
    Public Property LevelCount As Integer
End Class
