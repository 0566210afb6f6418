' Keeps a viewport, a polyline drawing tool and two pre-styled SharpDX models together: a blue
' line of thickness 1 and red 6×6 points.
Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX
Imports GarmeRen

Public Class Polyline3DAdapter
    Private ReadOnly _viewport As Viewport3DX
    Private ReadOnly _tool As MelviLor.DrawPolylineTool
    Private ReadOnly _line As New LineGeometryModel3D With {
        .Thickness = 1.0,
        .Color = System.Windows.Media.Colors.Blue
    }
    Private ReadOnly _points As New PointGeometryModel3D With {
        .Size = New System.Windows.Size(6, 6),
        .Color = System.Windows.Media.Colors.Red
    }

End Class
