''' <summary>
''' Lists the two 3D projection kinds, conical and orthogonal; ViewState defaults to Conica.
''' </summary>
Public Enum TipoProyeccion3D
    Conica
    Ortogonal
End Enum
