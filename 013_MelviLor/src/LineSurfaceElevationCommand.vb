' Builds an undoable edit that moves a line or surface group vertically by setting its ZIncrement
' to a new value. The constructor validates the input and finds the difference from the current
' ZIncrement. It then stores a before and an after copy of every segment in the group, with both
' endpoints shifted by that difference, plus the shifted Cota2D for 2D surfaces. Execute and Undo
' only write one stored set back under SyncGeom and recompute the 3D limits, so repeated cycles do
' no arithmetic and gather no rounding. Segments are keyed by list position, so the segment lists
' must keep their order between construction and apply.
Imports MelviLor.ModeloGeometria
Imports GarmeRen

Public NotInheritable Class LineSurfaceElevationCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _kind As TipoEntidad
    Private ReadOnly _index As Integer
    Private ReadOnly _before, _after As Double
    ''' <summary>
    ''' Positions in the Lineas or Superficies segment list, and entry i here belongs with entry i
    ''' of the matching before and after lists.
    ''' </summary>
    Private ReadOnly _indices As New List(Of Integer)
    Private ReadOnly _lineBefore, _lineAfter As New List(Of LineSegment)
    Private ReadOnly _surfaceBefore, _surfaceAfter As New List(Of SurfaceSegment)
    ''' <summary>
    ''' Only set for surfaces; for lines they keep their default and are never written.
    ''' </summary>
    Private ReadOnly _cotaBefore, _cotaAfter As Single
    Private _Description As String

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom, kind As TipoEntidad, index As Integer, value As Double, description As String)
        If project Is Nothing OrElse project.IsDisposed Then Throw New ArgumentException(NameOf(project))
        If kind <> TipoEntidad.Linea AndAlso kind <> TipoEntidad.Superficie Then Throw New ArgumentException(NameOf(kind))

        Dim group = project.GetGroup(kind, index)
        If group Is Nothing OrElse group.Deleted OrElse Not group.Active Then Throw New ArgumentException(NameOf(index))

        _project = project
        _kind = kind
        _index = index
        _after = value
        _Description = description
        ' Example: current ZIncrement 1.5 and value 4.0 give deltaZ 2.5, so every endpoint Z in
        ' the group rises by 2.5.
        _before = If(kind = TipoEntidad.Linea, project.Lineas.Groups(index).ZIncrement, project.Superficies.Groups(index).ZIncrement)

        Dim deltaZ = value - _before
        ' Rejects a value whose difference overflows, such as two huge values of opposite sign,
        ' before any segment is touched.
        If Not IsFinite(value) OrElse Not IsFinite(_before) OrElse Not IsFinite(deltaZ) Then
            Throw New ArgumentException(NameOf(value))
        End If

        Dim endpointTranslation As Func(Of Point3D, Point3D) = Function(p) As Point3D
                                                                   Dim translatedZ As Double = p.Z + deltaZ
                                                                   ' A finite deltaZ can still overflow on a large
                                                                   ' endpoint Z, so each result is checked, and the
                                                                   ' throw leaves the project unchanged.
                                                                   If Not IsFinite(translatedZ) Then Throw New ArgumentException(NameOf(value))
                                                                   Return New Point3D(p.X, p.Y, translatedZ)
                                                               End Function
        If kind = TipoEntidad.Linea Then
            For i = 0 To project.Lineas.Segments.Count - 1
                Dim segment = project.Lineas.Segments(i)
                If segment.GroupIndex <> index Then Continue For
                Dim changed = segment
                changed.StartPoint = endpointTranslation(segment.StartPoint)
                changed.EndPoint = endpointTranslation(segment.EndPoint)
                _indices.Add(i)
                _lineBefore.Add(segment)
                _lineAfter.Add(changed)
            Next
            ' Lines have no Cota2D, so the surface branch is skipped.
            Return
        End If

        Dim surface = project.Superficies.Groups(index)
        _cotaBefore = surface.Cota2D
        ' Starting equal to the old value lets Apply write Cota2D unconditionally, while non-2D
        ' surfaces keep it unchanged.
        _cotaAfter = _cotaBefore
        If surface.Is2D Then
            Dim translatedCota As Double = _cotaBefore + deltaZ
            ' Checked against Single.MaxValue before narrowing with CSng; e.g. Cota2D 10 with
            ' deltaZ 2.5 stores 12.5.
            If Not IsFinite(translatedCota) OrElse Math.Abs(translatedCota) > Single.MaxValue Then Throw New ArgumentException(NameOf(value))
            _cotaAfter = CSng(translatedCota)
        End If
        For i = 0 To project.Superficies.Segments.Count - 1
            Dim segment = project.Superficies.Segments(i)
            If segment.GroupIndex <> index Then Continue For
            Dim changed = segment
            changed.StartPoint = endpointTranslation(segment.StartPoint)
            changed.EndPoint = endpointTranslation(segment.EndPoint)
            _indices.Add(i)
            _surfaceBefore.Add(segment)
            _surfaceAfter.Add(changed)
        Next
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        Apply(False)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Apply(True)
    End Sub

    Private Sub Apply(undo As Boolean)
        ' Segments, ZIncrement, Cota2D and limits all change under one lock, so readers holding
        ' SyncGeom never see a half-applied shift.
        SyncLock _project.SyncGeom
            If _kind = TipoEntidad.Linea Then
                For i = 0 To _indices.Count - 1
                    _project.Lineas.Segments(_indices(i)) = If(undo, _lineBefore(i), _lineAfter(i))
                Next
                _project.Lineas.Groups(_index).ZIncrement = If(undo, _before, _after)
            Else
                For i = 0 To _indices.Count - 1
                    _project.Superficies.Segments(_indices(i)) = If(undo, _surfaceBefore(i), _surfaceAfter(i))
                Next
                Dim group = _project.Superficies.Groups(_index)
                group.ZIncrement = If(undo, _before, _after)
                group.Cota2D = If(undo, _cotaBefore, _cotaAfter)
            End If
            ' Recomputed after every write so the limits reflect the final state for either
            ' direction.
            _project.RecalcularLimites3D()
        End SyncLock
    End Sub
End Class
