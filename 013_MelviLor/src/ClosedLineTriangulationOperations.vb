Imports GalvaRo.Lines
Imports GarmeRen

''' <summary>
''' Solicitud de triangulado de líneas en contornos cerrados. Cada linea
''' seleccionada se evalua por separado; las cerradas se triangulan, las
''' abiertas se omiten con aviso. El resultado se añade al proyecto como un
''' grupo de triangulos nuevo por linea y la seleccion cambia a esos grupos.
''' </summary>
Public NotInheritable Class ClosedLineTriangulationOperations

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("ClosedLineTriangulation", key, args)
    End Function

    ''' <summary>Linea existente con cadena parametrica utilizable.</summary>
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        Return project IsNot Nothing AndAlso
                Not project.IsDisposed AndAlso
                index >= 0 AndAlso index < project.Lineas.Groups.Count AndAlso
                Not project.Lineas.Groups(index).Deleted AndAlso
                project.Lineas.Groups(index).Active AndAlso
                project.Lineas.Groups(index).Count > 0
    End Function

    ''' <summary>
    ''' Determina rapidamente si la linea contiene al menos un contorno
    ''' cerrado triangulable. Ignora el campo de activacion del segmento, de
    ''' la misma forma que el extractor utilizado en el triangulado y en la
    ''' captura del contorno.
    ''' </summary>
    Public Shared Function HasClosedContours(project As ProyectoGeom, index As Integer) As Boolean
        If Not Available(project, index) Then Return False
        Try
            ' Uses the same tolerance as Calculate. Without a token the check cannot be cancelled,
            ' and an ArgumentException counts as having no closed contour.
            Return ClosedLineTriangulation.Extract(LineToolbarOperations.SourceSegments(project, index), 0.000001, Nothing).Closed.Length > 0
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Public Class Source
        Public Index As Integer
        Public Group As LineGroup
        Public Name As String
        Public Color As Integer
        Public ZIncrement As Double
        Public Closed As Boolean
        Public Segments() As LineSegment

        ''' <summary>
        ''' Comprueba que la linea siga existiendo, no haya cambiado de objeto
        ''' o propietario y que todos los datos capturados coincidan.
        ''' </summary>
        Public Function Matches(project As ProyectoGeom) As Boolean
            ' ReferenceEquals catches the index now pointing at a different group object, even one
            ' with identical data.
            If Not Available(project, Index) OrElse
                    Not ReferenceEquals(Group, project.Lineas.Groups(Index)) Then Return False

            If Group.Name <> Name OrElse
                    Group.ColorArgb <> Color OrElse
                    Group.ZIncrement <> ZIncrement OrElse
                    Group.Closed <> Closed Then Return False

            Dim current = LineToolbarOperations.SourceSegments(project, Index)
            ' Endpoints are compared pairwise in order, so the same segments in a different order
            ' count as a change.
            Return current.Length = Segments.Length AndAlso
                    current.Select(Function(s, i) s.StartPoint.Equals(Segments(i).StartPoint) AndAlso
                                                   s.EndPoint.Equals(Segments(i).EndPoint)).All(Function(v) v)
        End Function
    End Class

    Public Class Output
        Public Original As Source
        Public Patches As New List(Of ClosedLineTriangulation.Patch)
    End Class

    Public Class Batch
        Public Outputs As New List(Of Output)
        Public Issues As New List(Of (Line As String, Contour As Integer, Code As String))
        Public OpenChains As Integer
        Public RedundantSegments As Integer
    End Class

    ''' <summary>
    ''' Verifica el estado y captura los segmentos de todas las lineas
    ''' pendientes de triangular.
    ''' </summary>
    Public Shared Function Capture(project As ProyectoGeom, indices As IEnumerable(Of Integer)) As Source()
        ' A repeated index is captured once. A single unavailable index fails the whole capture.
        Return indices.Distinct().Select(Function(i)
                                             If Not Available(project, i) Then Throw New ArgumentException("SourceChanged")
                                             Dim g = project.Lineas.Groups(i)
                                             Return New Source With {
                                                 .Index = i,
                                                 .Group = g,
                                                 .Name = g.Name,
                                                 .Color = g.ColorArgb,
                                                 .ZIncrement = g.ZIncrement,
                                                 .Closed = g.Closed,
                                                 .Segments = LineToolbarOperations.SourceSegments(project, i)
                                             }
                                         End Function).ToArray()
    End Function

    ''' <summary>
    ''' Calcula los contornos cerrados y los resuelve todos antes de exponer
    ''' un lote. Una geometria invalida o degenerada se registra sin propagar,
    ''' pero una cancelacion interrumpe inmediatamente el proceso.
    ''' </summary>
    Public Shared Function Calculate(sources() As Source, token As Threading.CancellationToken,
            Optional progress As IProgress(Of String) = Nothing) As Batch
        Dim result As New Batch
        For Each source In sources
            ' A cancellation raises OperationCanceledException, which the ArgumentException
            ' handler does not catch. It stops the whole batch instead of being logged as an
            ' issue.
            token.ThrowIfCancellationRequested()
            progress?.Report(T("Processing", source.Name))
            Dim output As New Output With {.Original = source}
            ' The output is added before extraction, so every source appears in Outputs even with
            ' zero patches and is rechecked by AddResult.
            result.Outputs.Add(output)
            Dim contours = ClosedLineTriangulation.Extract(source.Segments, 0.000001, token)
            result.OpenChains += contours.OpenChains
            result.RedundantSegments += contours.RedundantSegments
            If contours.InvalidSegments > 0 Then
                result.Issues.Add((source.Name, 0, "InvalidGeometry"))
            End If

            For i = 0 To contours.Closed.Length - 1
                token.ThrowIfCancellationRequested()
                Try
                    output.Patches.Add(ClosedLineTriangulation.Triangulate(contours.Closed(i), token))
                Catch ex As ArgumentException
                    ' Unknown messages are mapped to "TriangulationFailed", so the issue codes
                    ' stay within this fixed set.
                    Dim code = If({"InvalidGeometry", "DegenerateContour", "CollapsedProjection", "CrossedProjection", "TriangulationFailed"}.Contains(ex.Message), ex.Message, "TriangulationFailed")
                    ' Contour numbers are 1-based here, while 0 marks an issue with the whole
                    ' line.
                    result.Issues.Add((source.Name, i + 1, code))
                End Try
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Comprueba que las fuentes usadas para calcular siguen coincidiendo y
    ''' añade todos los parches como un solo comando deshacible. Devuelve los
    ''' grupos resultantes; una excepción deshace los elementos añadidos.
    ''' </summary>
    Public Shared Function AddResult(project As ProyectoGeom, batch As Batch) As Integer()
        ' Every captured line must still match, including lines that produced no patches. The
        ' check runs before any change to the project, so a stale batch leaves nothing behind.
        If project.IsDisposed OrElse batch.Outputs.Any(Function(o) Not o.Original.Matches(project)) Then
            Throw New ArgumentException("SourceChanged")
        End If

        ' Lines with no patches get no group. If no line has patches, the method returns an empty
        ' array with no command, selection change or notification.
        Dim outputs = batch.Outputs.Where(Function(o) o.Patches.Count > 0).ToArray()
        If outputs.Length = 0 Then Return {}

        ' The local T hides the shared T function from here on, so the localization calls below
        ' must be fully qualified.
        Dim T = project.Triangulos
        ' These counts are taken before anything is added. The catch block truncates every list
        ' back to them, which only works because groups, vertices, triangles and draw items are
        ' always appended at the end.
        Dim gc = T.Groups.Count
        Dim vc = T.Vertices.Count
        Dim tc = T.Triangles.Count
        Dim drawCount = project.DrawItemCount
        Dim groups As New List(Of IEntityGroup)()
        Dim indices As New List(Of Integer)()
        ' Names are compared case-insensitively. Names created in this batch join the set too, so
        ' two lines with the same name get "Name", "Name (2)" and so on.
        Dim names = T.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
        Try
            For Each contour In outputs
                Dim baseName = ClosedLineTriangulationOperations.T("Name", contour.Original.Name)
                Dim name = baseName
                Dim suffix = 2
                While Not names.Add(name)
                    name = $"{baseName} ({suffix})"
                    suffix += 1
                End While
                Dim index = T.AddGroup(name)
                Dim group = T.Groups(index)
                group.ColorArgb = contour.Original.Color
                group.ZIncrement = contour.Original.ZIncrement
                group.IsSection = False
                group.Suavizado = False
                group.SmoothingMode = TriangleSmoothingMode.None
                group.EdgeSameAsFill = False
                group.EdgeColorArgb = Color.DarkSlateGray.ToArgb()

                For Each patch In contour.Patches
                    ' Face indices are local to the patch, so they are offset by the vertex count
                    ' before the patch. For example, with start = 100, face (0,1,2) becomes
                    ' (100,101,102).
                    Dim start = T.Vertices.Count
                    For Each vertex In patch.Vertices
                        T.AddVertex(vertex, 0, 0.0F)
                    Next
                    For Each face In patch.Faces
                        T.AddTriangleToGroup(index, start + face.A, start + face.B, start + face.C, group.ColorArgb, -1L, Nothing, 0)
                    Next
                Next
                project.UpdateTriangleSunShading(index)
                project.EnsureDrawItem(TipoEntidad.Triangulo, index)
                indices.Add(index)
                groups.Add(group)
            Next
            ' The command is built and registered only after every group is complete. If Execute
            ' or the registration throws, the catch block rolls back all additions.
            Dim command As New AddEntitiesCommand(project, groups, ClosedLineTriangulationOperations.T("Menu"))
            command.Execute()
            project.RegistrarComandoEjecutado(command)
        Catch
            T.Groups.RemoveRange(gc, T.Groups.Count - gc)
            T.Vertices.RemoveRange(vc, T.Vertices.Count - vc)
            T.Triangles.RemoveRange(tc, T.Triangles.Count - tc)
            project.RemoveDrawItemsFrom(drawCount)
            Throw
        End Try
        ' Selection and notification run outside the Try, so they happen only after a successful
        ' commit.
        project.SetSelection(indices.Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = i}))
        project.NotifyProyectoModificado()
        Return indices.ToArray()
    End Function
End Class
