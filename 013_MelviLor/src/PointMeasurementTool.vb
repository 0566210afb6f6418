' Runs a two-click distance measurement between snapped points. Begin clears all points and
' activates the tool. Each Hover sets Target only from a valid snap, and sets PreviewPoint to that
' target or else to the free point. The first Pick fixes FirstPoint. The second Pick builds a
' result from FirstPoint to Target, clears the points, then raises Changed and Completed. The tool
' stays active after completing, so the next Pick starts a new measurement.
Imports GarmeRen
Public NotInheritable Class PointMeasurementTool
    Private _IsActive As Boolean
    Private _FirstPoint As Point3D?
    Private _Target As Point3D?
    Private _PreviewPoint As Point3D?

    Public ReadOnly Property IsActive As Boolean
        Get
            Return Me._IsActive
        End Get
    End Property
    Public ReadOnly Property FirstPoint As Point3D?
        Get
            Return Me._FirstPoint
        End Get
    End Property
    Public ReadOnly Property Target As Point3D?
        Get
            Return Me._Target
        End Get
    End Property
    Public ReadOnly Property PreviewPoint As Point3D?
        Get
            Return Me._PreviewPoint
        End Get
    End Property
    ''' <summary>
    ''' Nothing until a first point is fixed and a hover has supplied a preview point. The preview
    ''' end may be a free point, which Pick would not accept.
    ''' </summary>
    Public ReadOnly Property Preview As PointMeasurementResult
        Get
            Dim start As Point3D? = Me.FirstPoint

            If Not start.HasValue OrElse
               Not Me.PreviewPoint.HasValue Then

                Return Nothing

            End If

            Return New PointMeasurementResult(start.Value,
                                              Me.PreviewPoint.Value)

        End Get
    End Property

    Public Event Changed()
    Public Event Completed(ByVal result As PointMeasurementResult)

    Public Sub Begin()

        Me._FirstPoint = Nothing
        Me._Target = Nothing
        Me._PreviewPoint = Nothing
        ' Begin resets state even when the tool is already active, and always raises Changed.
        Me._IsActive = True

        RaiseEvent Changed()

    End Sub
    Public Sub Cancel()

        If Not Me.IsActive Then

            Return

        End If
        Me._FirstPoint = Nothing
        Me._Target = Nothing
        Me._PreviewPoint = Nothing
        Me._IsActive = False
        RaiseEvent Changed()

    End Sub
    Public Sub Hover(ByVal snap As SnapResult,
                     Optional ByVal freePoint As Point3D? = Nothing)

        If Not Me.IsActive Then

            Return

        End If
        ' A missing or invalid snap clears Target, so an earlier snap cannot be picked after the
        ' cursor moves off it.
        Me._Target = If(snap Is Nothing OrElse Not snap.IsValid,
                        Nothing,
                        New Point3D?(snap.WorldPoint))

        ' Falls back to freePoint, which may itself be Nothing; in that case Preview also returns
        ' Nothing.
        Me._PreviewPoint =
            If(Me._Target.HasValue,
               Me._Target,
               freePoint)

        RaiseEvent Changed()

    End Sub
    Public Sub Pick()

        ' Clicks without a snapped target are ignored; free points only drive the preview.
        If Not Me.IsActive OrElse
           Not Me.Target.HasValue Then

            Return

        End If

        If Not Me.FirstPoint.HasValue Then

            Me._FirstPoint = Me.Target

            RaiseEvent Changed()

            Return

        End If
        Dim result As New PointMeasurementResult(Me.FirstPoint.Value, Me.Target.Value)
        ' IsActive is left True, so measuring can continue. Changed is raised before Completed, so
        ' handlers of Completed already see the cleared points.
        Me._FirstPoint = Nothing
        Me._Target = Nothing
        Me._PreviewPoint = Nothing

        RaiseEvent Changed()
        RaiseEvent Completed(result)

    End Sub
End Class
