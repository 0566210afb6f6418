' Lists the two keep choices, Inside and Outside, used by clipping.
Namespace ModeloGeometria.Clipping
    Public Enum ClipKeepMode
        Inside
        Outside
    End Enum
End Namespace
