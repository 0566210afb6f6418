''' <summary>
''' Holds one view's camera state: pan offsets, zoom (default 1), origin, grid settings, a snap
''' tolerance in pixels (default 8), view kind, side and projection. Clonar builds a new instance.
''' It copies every scalar, and it rebuilds Grid with a fresh AxisGridSettings for each of X, Y and
''' Z, so editing the clone's grid leaves the original untouched. A Nothing Grid becomes a default
''' GridSettings. Clonar reads Grid.X, Grid.Y and Grid.Z directly, so each axis must be set whenever
''' Grid is. Any property added here, or any GridSettings member not named in Clonar, gets its
''' default in the clone unless it is copied there too.
''' </summary>
Public Class ViewState
    Public Property OffsetX As Double
    Public Property OffsetY As Double
    Public Property Zoom As Double = 1.0
    Public Property OrigenX As Double = 0.0
    Public Property OrigenY As Double = 0.0
    Public Property Grid As New GridSettings()
    Public Property SnapTolerancePx As Double = 8.0
    Public Property TipoVista As TipoVista = TipoVista.XY
    Public Property Lado As LadoVista = LadoVista.Superior
    Public Property Proyeccion3D As TipoProyeccion3D = TipoProyeccion3D.Conica

    Public Function Clonar() As ViewState
        Return New ViewState() With {
            .OffsetX = Me.OffsetX,
            .OffsetY = Me.OffsetY,
            .Zoom = Me.Zoom,
            .OrigenX = Me.OrigenX,
            .OrigenY = Me.OrigenY,
            .SnapTolerancePx = Me.SnapTolerancePx,
            .Grid = If(Me.Grid Is Nothing,
                   New GridSettings(),
                   New GridSettings() With {
                       .X = New AxisGridSettings With {
                           .Visible = Me.Grid.X.Visible,
                           .AutoOrigin = Me.Grid.X.AutoOrigin,
                           .Origin = Me.Grid.X.Origin,
                           .AutoStep = Me.Grid.X.AutoStep,
                           .Step = Me.Grid.X.Step},
                        .Y = New AxisGridSettings With {
                            .Visible = Me.Grid.Y.Visible,
                            .AutoOrigin = Me.Grid.Y.AutoOrigin,
                            .Origin = Me.Grid.Y.Origin,
                            .AutoStep = Me.Grid.Y.AutoStep,
                            .Step = Me.Grid.Y.Step},
                       .Z = New AxisGridSettings With {
                           .Visible = Me.Grid.Z.Visible,
                           .AutoOrigin = Me.Grid.Z.AutoOrigin,
                           .Origin = Me.Grid.Z.Origin,
                           .AutoStep = Me.Grid.Z.AutoStep,
                           .Step = Me.Grid.Z.Step},
                       .LineColor = Me.Grid.LineColor,
                       .LineDashStyle = Me.Grid.LineDashStyle,
                       .LineWidth = Me.Grid.LineWidth,
                       .ShowLabels = Me.Grid.ShowLabels,
                       .LabelColor = Me.Grid.LabelColor,
                       .LabelFontName = Me.Grid.LabelFontName,
                       .LabelFontSize = Me.Grid.LabelFontSize}),
            .TipoVista = Me.TipoVista,
            .Lado = Me.Lado,
            .Proyeccion3D = Me.Proyeccion3D
        }
    End Function

End Class
