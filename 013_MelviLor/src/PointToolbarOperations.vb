' Shared helpers behind a point toolbar. CanFilter and CanExportCsv decide from the project's
' current selection whether those actions apply, and both rely on Available for each selected
' group. VisiblePoints lists usable point groups. DeleteAll and Filter change the project only by
' passing command objects to EjecutarComando. Filter calls CanFilter first, and it throws when
' that check fails.
Imports GalvaRo.Lines
Imports GarmeRen
Public NotInheritable Class PointToolbarOperations

    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' True only for exactly two selected entities, one Punto and one Triangulo, both available.
    ''' Example: two point groups give a Punto count of 2 and return False. A Nothing project leaves
    ''' selection Nothing and returns False.
    ''' </summary>
    Public Shared Function CanFilter(ByVal project As ProyectoGeom) As Boolean

        Dim selection() As EntityRef = project?.SelectedEntities.ToArray
        Return selection IsNot Nothing AndAlso
               selection.Length = 2 AndAlso
               selection.Count(Function(r)
                                   Return r.Tipo = TipoEntidad.Punto
                               End Function) = 1 AndAlso
               selection.Count(Function(r)
                                   Return r.Tipo = TipoEntidad.Triangulo
                               End Function) = 1 AndAlso
               selection.All(Function(r)
                                 Return PointToolbarOperations.Available(project, r)
                             End Function)

    End Function
    ''' <summary>
    ''' Needs a non-empty selection in which every entity is an available point group; an empty
    ''' selection returns False.
    ''' </summary>
    Public Shared Function CanExportCsv(ByVal project As ProyectoGeom) As Boolean

        Return project IsNot Nothing AndAlso
            project.SelectedEntities.Any AndAlso
            project.SelectedEntities.All(Function(r)
                                             Return r.Tipo = TipoEntidad.Punto AndAlso
                                             PointToolbarOperations.Available(project, r)
                                         End Function)

    End Function
    ''' <summary>
    ''' Assumes project is not Nothing, as both callers check first. A group must exist, not be
    ''' deleted and hold at least one item; types other than Punto and Triangulo are never
    ''' available.
    ''' </summary>
    Private Shared Function Available(ByVal project As ProyectoGeom,
                                      ByVal r As EntityRef) As Boolean

        Dim group = project.GetGroup(r.Tipo, r.GroupIndex)
        If group Is Nothing OrElse
           group.Deleted Then

            Return False

        End If
        Select Case r.Tipo

            Case TipoEntidad.Punto
                Return project.Puntos.Groups(r.GroupIndex).Count > 0

            Case TipoEntidad.Triangulo
                Return project.Triangulos.Groups(r.GroupIndex).Count > 0

            Case Else
                Return False

        End Select

    End Function
    ''' <summary>
    ''' Returns references in ascending group index order, skipping hidden, deleted and empty
    ''' groups; a Nothing project gives an empty list.
    ''' </summary>
    Public Shared Function VisiblePoints(ByVal project As ProyectoGeom) As List(Of EntityRef)

        If project Is Nothing Then Return New List(Of EntityRef)

        Return Enumerable.Range(0, project.Puntos.Groups.Count).
               Where(Function(i)
                         Return project.Puntos.Groups(i).Visible AndAlso
                         Not project.Puntos.Groups(i).Deleted AndAlso
                         project.Puntos.Groups(i).Count > 0
                     End Function).
               Select(Function(i)
                          Return New EntityRef With
                          {
                            .Tipo = TipoEntidad.Punto,
                            .GroupIndex = i
                          }

                      End Function).ToList

    End Function
    ''' <summary>
    ''' Flags every not-yet-deleted point group as Deleted through a single
    ''' GroupPropertyChangeCommand. It returns False without running a command when no such group
    ''' exists.
    ''' </summary>
    Public Shared Function DeleteAll(ByVal project As ProyectoGeom,
                                     ByVal description As String) As Boolean

        If project Is Nothing Then Return False

        Dim groups As IList(Of IEntityGroup) =
            project.GetGroups(TipoEntidad.Punto)
        Dim indices As List(Of Integer) =
            Enumerable.Range(0, groups.Count).
            Where(Function(i)
                      Return Not groups(i).Deleted
                  End Function).ToList
        If indices.Count = 0 Then Return False

        ' The getter and setter lambdas let the command read and write each group's Deleted flag;
        ' True is the value applied.
        project.EjecutarComando(
        New GroupPropertyChangeCommand(Of Boolean)(
            project,
            groups,
            indices,
            Function(g)
                Return g.Deleted

            End Function, Sub(g, value)
                              g.Deleted = value
                          End Sub, True, description))

        Return True

    End Function
    ''' <summary>
    ''' Returns the number of points removed. ignoredComponents comes from the built volume, and
    ''' preservedBoundary counts selected-group points classified as Boundary or Uncertain.
    ''' </summary>
    Public Shared Function Filter(ByVal project As ProyectoGeom,
                                   ByVal deleteInside As Boolean,
                                   ByVal description As String,
                                   ByRef ignoredComponents As Integer,
                                   ByRef preservedBoundary As Integer) As Integer

        If Not PointToolbarOperations.CanFilter(project) Then

            Throw New ArgumentException("Seleccione un nodo de puntos y una triangulación.")

        End If
        ' Single cannot fail here, because CanFilter has just confirmed exactly one Punto and one
        ' Triangulo in the selection.
        Dim pointGroup As Integer =
            project.SelectedEntities.
            Single(Function(r)
                       Return r.Tipo = TipoEntidad.Punto
                   End Function).GroupIndex

        Dim triangleGroup As Integer =
            project.SelectedEntities.
            Single(Function(r)
                       Return r.Tipo = TipoEntidad.Triangulo
                   End Function).GroupIndex
        ' Vertex index triples of the selected triangle group. They index the shared
        ' Triangulos.Vertices array passed next, so both must come from the same collection.
        Dim boundary() As (Integer, Integer, Integer) =
        project.Triangulos.GetTrianglesOfGroup(triangleGroup).
                Select(Function(t)
                           Return (t.V0, t.V1, t.V2)
                       End Function).ToArray
        Dim volume As New ClosedMeshVolume(
            project.Triangulos.Vertices.Select(Function(v)
                                                   Return v.Position
                                               End Function).ToArray,
            boundary,
            False,
            False,
            Nothing)
        ignoredComponents = volume.IgnoredComponents
        preservedBoundary = 0

        Dim original() As PointEntity = project.Puntos.Points.ToArray
        Dim points As New List(Of PointEntity)

        ' Points of other groups are copied through unchanged.
        For Each point In original

            If point.GroupIndex <> pointGroup Then

                points.Add(point)

                Continue For

            End If
            Dim location = volume.Classify(point.Position, Nothing)

            ' Counted whatever the mode, because keep only drops Inside or Outside points.
            ' Example: with deleteInside True, a Boundary point is kept and counted.
            If location = VolumeLocation.Boundary OrElse
               location = VolumeLocation.Uncertain Then

                preservedBoundary += 1

            End If
            Dim keep As Boolean

            If deleteInside Then

                keep = location <> VolumeLocation.Inside

            Else

                keep = location <> VolumeLocation.Outside

            End If
            If keep Then points.Add(point)

        Next
        ' The command receives both the full original list and the filtered list, and it is only
        ' issued when at least one point was dropped.
        Dim deletedPoints As Integer = original.Length - points.Count

        If deletedPoints > 0 Then

            project.EjecutarComando(New ModeloGeometria.Clipping.ClipPointsCommand(project, original, points, description))

        End If
        Return deletedPoints

    End Function

End Class
