''' <summary>
''' Holds a document path, a name and a geometry hash as settable properties.
''' </summary>
Public Class RememberedTriangulation
    Public Property DocumentPath As String
    Public Property Name As String
    Public Property GeometryHash As String
End Class
