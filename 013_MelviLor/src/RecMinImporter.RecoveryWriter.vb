' Streams a project to a recovery XML file while hashing the bytes, and reads mesh, point and
' project-setting state back from such files. WriteRecoveryCandidate installs a context holding
' the XmlWriter, the cancellation token and a change check, then runs the shared document builder.
' While that context is set, the Begin, Flush and End helpers and the Stream writers push elements
' straight to the writer instead of keeping the whole tree in memory. Each RecoveryCheckpoint
' aborts the write if cancellation is requested or the project's revision or recovery epoch has
' moved since the write began. Point tables from other sources go through InstallPointTable, which
' picks a data column and shifts X and Y.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports System.Xml
Imports GalvaRo
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class RecMinImporter

    ''' <summary>
    ''' Adds a new point group built from the table and returns its index. It returns -1 when the
    ''' table is empty or the column choice is cancelled. The data column comes from the selector
    ''' when one is given, and otherwise from an input box. A single field is used without asking,
    ''' and with no fields the colour field name becomes empty.
    ''' </summary>
    Private Shared Function InstallPointTable(project As ProyectoGeom,
                                              table As Points.PointTable,
                                              name As String,
                                              selector As Func(Of IReadOnlyList(Of String), String)) As Integer
        If project Is Nothing Then Throw New ArgumentNullException(NameOf(project))
        If table.Points.Count = 0 Then Return -1

        Dim fields As String() = table.Fields.Select(Function(f) f.Name).ToArray()
        Dim colorFieldName As String = fields.FirstOrDefault()
        If fields.Length > 1 Then
            If selector IsNot Nothing Then
                colorFieldName = selector.Invoke(fields)
                If colorFieldName Is Nothing Then Return -1
                ' A selector that returns Nothing counts as a cancel, but a name that is not among
                ' the table's fields counts as a caller error.
                If Not fields.Contains(colorFieldName) Then Throw New ArgumentException("InvalidField")
            Else
                ' Lists the fields with 1-based numbers: fields Au and Cu give "1 - Au" and "2 -
                ' Cu", and the default answer "1" picks the first.
                Dim popup As String = String.Join(
                    Environment.NewLine,
                    fields.Select(Function(f, i) $"{i + 1} - {f}"))
                Dim selection As String
                Dim selectedIndex As Integer

                ' Asks again until the answer is an integer in 1..fields.Length. A blank answer,
                ' including a cancelled box, abandons the import.
                Do
                    selection = InputBox(popup,
                        TranslateImporter("Csv.SelectDataColumn"),
                        "1")
                    If String.IsNullOrWhiteSpace(selection) Then Return -1
                Loop Until Integer.TryParse(selection, selectedIndex) AndAlso
                    selectedIndex >= 1 AndAlso
                    selectedIndex <= fields.Length

                colorFieldName = fields(selectedIndex - 1)
            End If
        End If

        Dim groupId As Integer = project.Puntos.AddGroup(name)
        Dim targetGroup As PointGroup = project.Puntos.Groups(groupId)
        targetGroup.Fields = table.Fields
        targetGroup.ColorFieldName = If(colorFieldName, "")
        targetGroup.PointSize = 4
        ' The header always starts with the four fixed columns; with fields Au and Cu it becomes
        ' "N;X;Y;Z;Au;Cu".
        targetGroup.Header = "N;X;Y;Z" + If(fields.Length > 0, ";" + String.Join(";", fields), "")

        ' Resolved after ColorFieldName is set, so the index follows the chosen column.
        Dim dataField As Integer = PointDisplay.FieldIndex(targetGroup)
        ' Reserves room for every point up front, before they are added one by one.
        project.Puntos.EnsurePointCapacity(table.Points.Count)
        For Each point As PointEntity In table.Points
            ' Subtracts the AddE and AddN offsets from X and Y only; Z is kept as read.
            point.Position = New Point3D(point.Position.X - AddE,
                                       point.Position.Y - AddN,
                                       point.Position.Z)
            point.ColorArgb = targetGroup.ColorArgb
            Dim value As Double? = PointDisplay.Value(point, dataField)
            point.HasData = value IsNot Nothing
            ' Values outside the Single range are clamped before narrowing, so 1e40 stores
            ' Single.MaxValue rather than infinity. Points without a value store 0 with HasData
            ' False.
            point.DataValue = If(value Is Nothing,
                0,
                CSng(Clamp(value.GetValueOrDefault(),
                    Single.MinValue,
                    Single.MaxValue)))
            project.Puntos.AddPointToGroup(groupId, point)
        Next

        ' Runs after every point is added. The draw item and the 3D limits are then refreshed so
        ' they include the new group.
        PointDisplay.Statistics(targetGroup, project.Puntos.GetPointsOfGroup(groupId))
        project.EnsureDrawItem(TipoEntidad.Punto, groupId)
        project.RecalcularLimites3D()
        Return groupId
    End Function

    ''' <summary>
    ''' Restores a point group from a snapshot stored under the node, adding dx, dy and dz to each
    ''' position. It returns False and adds nothing when the state element is missing or its version
    ''' attribute isn't "1".
    ''' </summary>
    Private Shared Function ImportPointState(project As ProyectoGeom,
                                            ns As XNamespace,
                                            node As XElement,
                                            name As String,
                                            visible As Boolean,
                                            dx As Double,
                                            dy As Double,
                                            dz As Double) As Boolean
        Dim stateNode As XElement = node.Element(EntityState + "points")
        If stateNode Is Nothing OrElse
           stateNode.Attribute("version")?.Value <> "1" Then Return False

        Dim snapshot As EntityNodeSnapshot(Of PointGroup, PointEntity) =
            EntityNodeSnapshotCodec.Read(Of PointGroup, PointEntity)(stateNode.Value)
        Dim group As PointGroup = snapshot.Group
        ' The new group's index equals the current count because the group is appended just below.
        Dim groupId As Integer = project.Puntos.Groups.Count
        group.Name = name
        group.Visible = visible
        ' The snapshot's own Active value is passed to ParseBool as the fallback.
        group.Active = ParseBool(node.Element(ns + "active")?.Value, group.Active)
        group.Deleted = False
        ' Snapshot placement is discarded: the group starts after all existing points with a zero
        ' count before its points are added through AddPointToGroup.
        group.StartIndex = project.Puntos.Points.Count
        group.Count = 0
        project.Puntos.Groups.Add(group)

        For Each point As PointEntity In snapshot.Items
            ' The offsets are added here, whereas InstallPointTable subtracts AddE and AddN.
            point.Position = New Point3D(point.Position.X + dx,
                                       point.Position.Y + dy,
                                       point.Position.Z + dz)
            project.Puntos.AddPointToGroup(groupId, point)
        Next

        PointDisplay.Statistics(group, project.Puntos.GetPointsOfGroup(groupId))
        project.EnsureDrawItem(TipoEntidad.Punto, groupId)
        Return True
    End Function

    ''' <summary>
    ''' Stores the default deposit and the file dialog directories as JSON text inside the metadata
    ''' element, and does so only in AllExceptDeleted mode. It expects the root to already hold a
    ''' metadata element in its own namespace. A missing deposit or an empty directory map writes
    ''' nothing.
    ''' </summary>
    Private Shared Sub ExportProjectDeposit(
        project As ProyectoGeom,
        root As XElement,
        mode As RMRXExportMode
    )
        If mode <> RMRXExportMode.AllExceptDeleted Then Return

        Dim metadata As XElement = root.Element(root.Name.Namespace + "metadata")

        If project.DefaultDeposit IsNot Nothing Then
            metadata.Add(New XElement(
                ProjectSettingsNamespace + "defaultDeposit",
                JsonSerializer.Serialize(project.DefaultDeposit)))
        End If

        If project.FileDialogDirectories.Count > 0 Then
            metadata.Add(New XElement(
                ProjectSettingsNamespace + "fileDialogDirectories",
                JsonSerializer.Serialize(project.FileDialogDirectories)))
        End If
    End Sub

    ''' <summary>
    ''' Reverses ExportProjectDeposit and runs only when restore is True. Malformed JSON in either
    ''' element is ignored and leaves the project's current value as it was.
    ''' </summary>
    Private Shared Sub ImportProjectDeposit(
        project As ProyectoGeom,
        document As XDocument,
        restore As Boolean
    )
        If restore = False Then Exit Sub

        ' The null-conditional chain yields Nothing when the root, the metadata element or the
        ' setting element is absent.
        Dim defaultDeposit As XElement =
            document.Root?.Element(document.Root.Name.Namespace + "metadata")?.Element(
                ProjectSettingsNamespace + "defaultDeposit"
            )
        Try
            If defaultDeposit IsNot Nothing Then

                project.DefaultDeposit =
                    JsonSerializer.Deserialize(Of RecMinDepositReference)(defaultDeposit.Value)
            End If
        Catch ex As JsonException
        End Try

        Dim managedFileDialogDirectories As XElement =
            document.Root?.Element(document.Root.Name.Namespace + "metadata")?.Element(
                ProjectSettingsNamespace + "fileDialogDirectories"
            )
        If Not managedFileDialogDirectories Is Nothing Then

            Try
                ' Merges into the existing map: matching keys are overwritten and other keys kept.
                ' Entries with blank paths are skipped, so they never replace a stored directory.
                Dim directories As Dictionary(Of String, String) =
                    JsonSerializer.Deserialize(Of Dictionary(Of String, String))(managedFileDialogDirectories.Value)
                If directories IsNot Nothing Then
                    For Each directoryEntry As KeyValuePair(Of String, String) In directories
                        If Not String.IsNullOrWhiteSpace(directoryEntry.Value) Then
                            project.FileDialogDirectories(directoryEntry.Key) = directoryEntry.Value
                        End If
                    Next
                End If
            Catch ex As JsonException

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the whole project (all except deleted) to a new file at path and returns the SHA-256
    ''' of the written bytes as hex. FileMode.CreateNew makes it fail if the file already exists.
    ''' The write ends with OperationCanceledException when the token fires or the project changes
    ''' mid-write.
    ''' </summary>
    Public Shared Function WriteRecoveryCandidate(
        project As ProyectoGeom,
        path As String,
        cancellation As CancellationToken
    ) As String
        Dim settings As New XmlWriterSettings With {
            .Encoding = New Text.UTF8Encoding(False),
            .Indent = False,
            .CloseOutput = False
        }

        Using stream As New FileStream(
            path,
            FileMode.CreateNew,
            FileAccess.Write,
            FileShare.None,
            128 * 1024,
            FileOptions.SequentialScan)
            Using hashing As SHA256 = SHA256.Create()
                ' Every byte is hashed on its way to the file. leaveOpen True keeps the file
                ' stream open after the crypto stream is disposed.
                Using crypto As New CryptoStream(stream, hashing, CryptoStreamMode.Write, True)
                    Using writer As XmlWriter = XmlWriter.Create(crypto, settings)
                        ' Captured before writing; the Unchanged check compares the live values
                        ' against these at every checkpoint.
                        Dim revision = project.DocumentRevision
                        Dim epoch = project.CommandManager.RecoveryEpoch
                        RecoveryWriter.Value = New RecoveryWriterContext With {
                            .Writer = writer,
                            .Cancellation = cancellation,
                            .Unchanged = Function() project.DocumentRevision = revision AndAlso
                                                    project.CommandManager.RecoveryEpoch = epoch
                        }
                        Try
                            ' While the context is set, the builder's recovery hooks stream
                            ' content to the writer.
                            ConstruirRMRXDocumento(
                                project,
                                RMRXExportMode.AllExceptDeleted,
                                Nothing)
                        Finally
                            ' Cleared in Finally so later builds, including those after a failure,
                            ' don't stream into a disposed writer.
                            RecoveryWriter.Value = Nothing
                        End Try
                    End Using
                    ' Runs after the XmlWriter is disposed, so all its buffered output has reached
                    ' the hash. It completes the digest, and the file is then flushed to disk
                    ' before the hash is read.
                    crypto.FlushFinalBlock()
                    stream.Flush(True)
                    Return ToHexString(hashing.Hash)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Does nothing outside a recovery write. Otherwise it throws on cancellation or when the
    ''' captured revision or epoch no longer matches.
    ''' </summary>
    Private Shared Sub RecoveryCheckpoint()
        Dim context As RecoveryWriterContext = RecoveryWriter.Value
        If context Is Nothing Then Return

        context.Cancellation.ThrowIfCancellationRequested()
        If Not context.Unchanged.Invoke() Then
            Throw New OperationCanceledException()
        End If
    End Sub

    ''' <summary>
    ''' Writes only the start tag and attributes of element, not its children, leaving it open for
    ''' the caller to fill and close. Namespace declarations become xmlns attributes: the default
    ''' one plain, prefixed ones as xmlns:prefix.
    ''' </summary>
    Private Shared Sub StartRecoveryElement(element As XElement)
        Dim writer As XmlWriter = RecoveryWriter.Value.Writer
        writer.WriteStartElement(
            element.Name.LocalName,
            element.Name.NamespaceName)

        For Each attribute As XAttribute In element.Attributes()
            If attribute.IsNamespaceDeclaration Then
                If attribute.Name.LocalName = "xmlns" Then
                    writer.WriteAttributeString("xmlns", attribute.Value)
                Else
                    writer.WriteAttributeString(
                        "xmlns",
                        attribute.Name.LocalName,
                        Nothing,
                        attribute.Value)
                End If
            Else
                writer.WriteAttributeString(
                    attribute.Name.LocalName,
                    attribute.Name.NamespaceName,
                    attribute.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the root, project and children elements in that order and leaves all three open. The
    ''' project element is taken as the parent of children. Every other child of root and of project
    ''' is written whole first, so those siblings come before the streamed part wherever they sit in
    ''' the tree.
    ''' </summary>
    Private Shared Sub BeginRecoveryDocument(root As XElement,
                                             children As XElement)
        If RecoveryWriter.Value Is Nothing Then Return

        RecoveryCheckpoint()
        Dim project As XElement = children.Parent
        Dim writer As XmlWriter = RecoveryWriter.Value.Writer
        writer.WriteStartDocument()
        StartRecoveryElement(root)
        For Each child As XElement In root.Elements().
                                           Where(Function(element) element IsNot project)
            child.WriteTo(writer)
        Next

        StartRecoveryElement(project)
        For Each child As XElement In project.Elements().
                                              Where(Function(element) element IsNot children)
            child.WriteTo(writer)
        Next

        StartRecoveryElement(children)
    End Sub

    Private Shared Sub FlushRecoveryChildren(children As XElement)
        If RecoveryWriter.Value Is Nothing Then Return

        RecoveryCheckpoint()
        ' ToArray takes a snapshot because each child is removed during the loop. Removing them
        ' keeps the in-memory tree from growing as items are streamed.
        For Each child As XElement In children.Elements().ToArray()
            child.WriteTo(RecoveryWriter.Value.Writer)
            child.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Closes what BeginRecoveryDocument opened. Remaining buffered children are flushed and
    ''' children and project are closed. The root's resources element is written after the project,
    ''' and then the root is closed. It expects resources to exist under root.
    ''' </summary>
    Private Shared Sub EndRecoveryDocument(root As XElement,
                                           children As XElement)
        If RecoveryWriter.Value Is Nothing Then Return

        FlushRecoveryChildren(children)
        Dim writer As XmlWriter = RecoveryWriter.Value.Writer
        writer.WriteEndElement()
        writer.WriteEndElement()
        root.Element(root.Name.Namespace + "resources").WriteTo(writer)
        writer.WriteEndElement()
        writer.WriteEndDocument()
    End Sub

    ''' <summary>
    ''' Streams one triangle group as a node with a meshGeometry body. Vertices are renumbered from
    ''' 1, keeping only those used by its faces. Extra vertex and face values go into EntityState
    ''' attributes, which RecoveryVertexState and RecoveryFaceState read back.
    ''' </summary>
    Private Shared Sub StreamRecoveryMesh(project As ProyectoGeom,
                                         index As Integer,
                                         node As XElement)
        Dim writer As XmlWriter = RecoveryWriter.Value.Writer
        Dim ns As String = node.Name.NamespaceName
        WriteTriangleTextureState(node, project, project.Triangulos.Groups(index))
        ' Declares the r prefix on the node so the attributes below can use it, and marks the node
        ' with recoveryState 1.
        node.SetAttributeValue(XNamespace.Xmlns + "r",
                               EntityState.NamespaceName)
        node.SetAttributeValue(EntityState + "recoveryState", 1)

        StartRecoveryElement(node)
        For Each child As XElement In node.Elements()
            child.WriteTo(writer)
        Next

        writer.WriteStartElement("meshGeometry", ns)
        Dim vertexIds As New Dictionary(Of Integer, Integer)()
        ' GroupBy keeps the smoothing groups in order of first appearance, and that order decides
        ' the vertex numbering below.
        Dim smoothingGroups As IGrouping(Of Integer, Integer)() = CheckedRecoveryFaces(project, index).
            GroupBy(Function(f) project.Triangulos.Triangles(f).SmoothingGroup).
            ToArray()
        For Each smoothingGroup As Integer In smoothingGroups.SelectMany(
            Function(group) group)

            RecoveryCheckpoint()
            Dim face As Triangle = project.Triangulos.Triangles(smoothingGroup)
            ' The first use of a vertex assigns the next id. Faces (5,9,2) then (9,7,5) give 5→1,
            ' 9→2, 2→3, 7→4.
            vertexIds.TryAdd(face.V0, vertexIds.Count + 1)
            vertexIds.TryAdd(face.V1, vertexIds.Count + 1)
            vertexIds.TryAdd(face.V2, vertexIds.Count + 1)
        Next

        writer.WriteStartElement("vertices", ns)
        For Each pair As KeyValuePair(Of Integer, Integer) In vertexIds
            RecoveryCheckpoint()
            Dim vertex As TriVertex = project.Triangulos.Vertices(pair.Key)
            Dim position As Point3D = vertex.Position
            writer.WriteStartElement("v", ns)
            writer.WriteAttributeString(
                "id",
                XmlConvert.ToString(pair.Value))
            ' A zero colour or zero value is omitted, and RecoveryVertexState leaves a vertex
            ' unchanged when the attribute is missing.
            If vertex.ColorArgb <> 0 Then
                writer.WriteAttributeString(
                    "r",
                    "colour",
                    EntityState.NamespaceName,
                    XmlConvert.ToString(vertex.ColorArgb))
            End If
            If vertex.DataValue <> 0 Then
                writer.WriteAttributeString(
                    "r",
                    "value",
                    EntityState.NamespaceName,
                    XmlConvert.ToString(vertex.DataValue))
            End If
            writer.WriteElementString(
                "x",
                ns,
                XmlConvert.ToString(position.X))
            writer.WriteElementString(
                "y",
                ns,
                XmlConvert.ToString(position.Y))
            writer.WriteElementString(
                "z",
                ns,
                XmlConvert.ToString(position.Z))
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        For Each grouped As IGrouping(Of Integer, Integer) In
            smoothingGroups.OrderBy(Function(group) group.Key)

            Dim smoothingId As Integer = grouped.Key
            ' A smoothingGroup wrapper is written only when there are several groups or the single
            ' group's id isn't 0. A lone group 0 puts its faces directly under meshGeometry.
            Dim hasTextureVertices As Boolean =
                (smoothingGroups.Length > 1) OrElse (smoothingId <> 0)

            If hasTextureVertices Then
                writer.WriteStartElement("smoothingGroup", ns)
                writer.WriteAttributeString("version", "3")
                writer.WriteAttributeString(
                    "id",
                    XmlConvert.ToString(smoothingId))
                writer.WriteStartElement("textureVertices", ns)
                ' Collects the distinct vertices of this group's faces. Each tv entry reuses the
                ' renumbered vertex id for both id and vId.
                Dim textureIds As New HashSet(Of Integer)()
                For Each textureFaceIndex As Integer In grouped
                    RecoveryCheckpoint()
                    Dim textureFace As Triangle =
                        project.Triangulos.Triangles(textureFaceIndex)
                    textureIds.Add(textureFace.V0)
                    textureIds.Add(textureFace.V1)
                    textureIds.Add(textureFace.V2)
                Next
                For Each vertexIndex As Integer In textureIds
                    RecoveryCheckpoint()
                    writer.WriteStartElement("tv", ns)
                    writer.WriteAttributeString(
                        "id",
                        XmlConvert.ToString(vertexIds(vertexIndex)))
                    writer.WriteElementString(
                        "vId",
                        ns,
                        XmlConvert.ToString(vertexIds(vertexIndex)))
                    writer.WriteEndElement()
                Next
                writer.WriteEndElement()
            End If

            writer.WriteStartElement("faces", ns)
            ' Face ids restart at 1 in each smoothing group.
            Dim localFaceId As Integer = 0
            For Each faceIndex As Integer In grouped
                RecoveryCheckpoint()
                Dim face As Triangle = project.Triangulos.Triangles(faceIndex)
                localFaceId += 1
                writer.WriteStartElement("f", ns)
                writer.WriteAttributeString(
                    "id",
                    XmlConvert.ToString(localFaceId))
                ' Colour is stored only when it differs from the group colour.
                If face.ColorArgb <>
                   project.Triangulos.Groups(index).ColorArgb Then

                    writer.WriteAttributeString(
                        "r",
                        "colour",
                        EntityState.NamespaceName,
                        XmlConvert.ToString(face.ColorArgb))
                End If
                If face.LayerLink <> 0 Then
                    writer.WriteAttributeString(
                        "r",
                        "layer",
                        EntityState.NamespaceName,
                        XmlConvert.ToString(face.LayerLink))
                End If
                If Not String.IsNullOrEmpty(face.Marca) Then
                    writer.WriteAttributeString(
                        "r",
                        "mark",
                        EntityState.NamespaceName,
                        face.Marca)
                End If
                ' Corners use the renumbered ids; vertexIds already holds every vertex of every
                ' checked face.
                writer.WriteElementString(
                    "v1",
                    ns,
                    XmlConvert.ToString(vertexIds(face.V0)))
                writer.WriteElementString(
                    "v2",
                    ns,
                    XmlConvert.ToString(vertexIds(face.V1)))
                writer.WriteElementString(
                    "v3",
                    ns,
                    XmlConvert.ToString(vertexIds(face.V2)))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()

            If hasTextureVertices Then
                writer.WriteEndElement()
            End If
        Next
        ' Closes meshGeometry, then the node opened by StartRecoveryElement.
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Streams a generic entity group as a node with visible and active values and an empty
    ''' transform element. An optional source element follows, then a version 1 state element named
    ''' by state that holds the group and its items. ImportPointState accepts such a state when its
    ''' name is points.
    ''' </summary>
    Private Shared Sub StreamRecoveryEntityNode(Of TGroup As IEntityGroup, TItem)(
        ns As XNamespace,
        group As TGroup,
        items As IEnumerable(Of TItem),
        kind As String,
        state As String,
        id As Integer,
        Optional source As XElement = Nothing)

        Dim writer As XmlWriter = RecoveryWriter.Value.Writer
        Dim node As New XElement(
            ns + "node",
            New XAttribute("id", id),
            New XAttribute("name", group.Name),
            New XAttribute("type", kind),
            New XElement(ns + "visible", group.Visible),
            New XElement(ns + "active", group.Active),
            New XElement(ns + "transform"))

        StartRecoveryElement(node)
        For Each child As XElement In node.Elements()
            child.WriteTo(writer)
        Next
        If source IsNot Nothing Then source.WriteTo(writer)

        ' The state element lives in the EntityState namespace, and the codec writes the items
        ' under the recovery token.
        writer.WriteStartElement(state, EntityState.NamespaceName)
        writer.WriteAttributeString("version", "1")
        EntityNodeSnapshotCodec.WriteXml(
            writer,
            group,
            CheckedRecoveryItems(items),
            "Items",
            RecoveryWriter.Value.Cancellation)
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Uses the same layout as StreamRecoveryEntityNode with type drillholes. The difference is
    ''' that the state element sits inside drillholeModel and uses the SondeoExtension namespace.
    ''' </summary>
    Private Shared Sub StreamRecoverySondeos(
        ns As XNamespace,
        group As SondeoGroup,
        holes As IEnumerable(Of Sondeo),
        id As Integer
    )
        Dim writer As XmlWriter = RecoveryWriter.Value.Writer
        Dim node As New XElement(
            ns + "node",
            New XAttribute("id", id),
            New XAttribute("name", group.Name),
            New XAttribute("type", "drillholes"),
            New XElement(ns + "visible", group.Visible),
            New XElement(ns + "active", group.Active),
            New XElement(ns + "transform"))

        StartRecoveryElement(node)
        For Each child As XElement In node.Elements()
            child.WriteTo(writer)
        Next

        writer.WriteStartElement("drillholeModel", ns.NamespaceName)
        writer.WriteStartElement("state", SondeoExtension.NamespaceName)
        writer.WriteAttributeString("version", "1")
        EntityNodeSnapshotCodec.WriteXml(
            writer,
            group,
            CheckedRecoveryItems(holes),
            "Holes",
            RecoveryWriter.Value.Cancellation)
        writer.WriteEndElement()
        writer.WriteEndElement()
        ' Closes state, then drillholeModel, then node.
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Applies the optional colour and value attributes written by StreamRecoveryMesh; a missing or
    ''' unparsable attribute leaves the field unchanged. The value is parsed with the invariant
    ''' culture to match XmlConvert's output.
    ''' </summary>
    Private Shared Function RecoveryVertexState(vertex As TriVertex,
                                               element As XElement) As TriVertex
        Dim colour As Integer
        If Integer.TryParse(element.Attribute(EntityState + "colour")?.Value,
                           colour) Then
            vertex.ColorArgb = colour
        End If

        Dim value As Single
        If Single.TryParse(
            element.Attribute(EntityState + "value")?.Value,
            NumberStyles.Float,
            CultureInfo.InvariantCulture,
            value) Then
            vertex.DataValue = value
        End If

        Return vertex
    End Function

    ''' <summary>
    ''' Applies the optional colour, layer and mark attributes. Colour sets both the stored and the
    ''' render colour. A mark attribute that is present is copied even when empty, while the writer
    ''' omits empty marks.
    ''' </summary>
    Private Shared Function RecoveryFaceState(face As Triangle, element As XElement) As Triangle
        Dim colour As Integer
        If Integer.TryParse(element.Attribute(EntityState + "colour")?.Value,
                           colour) Then
            face.ColorArgb = colour
            face.RenderColorArgb = colour
        End If

        Dim layer As Long
        If Long.TryParse(element.Attribute(EntityState + "layer")?.Value,
                        layer) Then
            face.LayerLink = layer
        End If

        If element.Attribute(EntityState + "mark") IsNot Nothing Then
            face.Marca = element.Attribute(EntityState + "mark").Value
        End If

        Return face
    End Function

End Class
