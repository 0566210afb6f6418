' Moves project entity groups (capas, blocks and text notes) into and out of XML nodes, and
' carries such XML across the Windows clipboard. Export methods append one node per exported group
' or note to a shared children element and advance a ByRef nextId. Import methods read a versioned
' element in the EntityState namespace that holds a JSON snapshot, shift coordinates by a dx/dy/dz
' offset, append the group and then call EnsureDrawItem with its new index. Database connection
' passwords are blanked on a serialized copy before export, so the live project keeps them.
' Clipboard writing stores the same document under a registered custom format, Unicode text and
' plain text, and reading tries those formats in that order.
Imports MelviLor.basGlobal
Imports QuavaRex.Display
Imports QuavaRex.Labels
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeCore.Algorithms
Imports RMFreeCore.Models
Imports RMFreeCore.Render
Imports GarmeRen
Imports GarmeRen.Structures
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.IO.Packaging
Imports System.Reflection.Metadata
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports System.Text.Json.Serialization.Metadata
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Xml
Imports System.Xml.Linq

Partial Public Class RecMinImporter

    ''' <summary>
    ''' Shared options so that fields of BenchedSurfaceContinuationState, and not only its
    ''' properties, go into its JSON and come back out; the writer and the reader must use the same
    ''' options.
    ''' </summary>
    Private Shared ReadOnly BenchedContinuationJson As New JsonSerializerOptions With {.IncludeFields = True}

    ''' <summary>
    ''' Standard Win32 clipboard format number for ANSI text, tried last when reading.
    ''' </summary>
    Private Const ClipboardText As Integer = 1
    ''' <summary>
    ''' Standard Win32 clipboard format number for null-terminated UTF-16 text; reading decodes this
    ''' format as UTF-16 and every other format as byte text.
    ''' </summary>
    Private Const ClipboardUnicodeText As Integer = 13

    ''' <summary>
    ''' Namespace for the extension elements placed inside nodes alongside the document's own ns
    ''' elements.
    ''' </summary>
    Private Shared ReadOnly EntityState As XNamespace = "http://lanritra.es/recminfree/xml/entity-state/1"
    Private Shared ReadOnly ProjectSettingsNamespace As XNamespace = "http://lanritra.es/recminfree/xml/project-settings/1"

    ''' <summary>
    ''' AsyncLocal keeps the recovery context per asynchronous flow, so concurrent exports do not
    ''' see each other's writer. While a value is set, ExportNotes streams note groups instead of
    ''' building them in memory.
    ''' </summary>
    Private Shared ReadOnly RecoveryWriter As New Threading.AsyncLocal(Of RecoveryWriterContext)

    Private Shared ReadOnly SondeoExtension As XNamespace = "http://lanritra.es/recminfree/xml/drillhole-state/1"
    Private Shared ReadOnly TextureJsonOptions As New JsonSerializerOptions With {.IncludeFields = True}

    Public Shared Event ProgressChanged As ProgressChangedEventHandler

    ''' <summary>
    ''' High bit of a WKB geometry type code, marking a geometry with Z values; as an Integer
    ''' literal its value is Integer.MinValue.
    ''' </summary>
    Private Const WKB_25D_BIT As Integer = &H80000000

    ''' <summary>
    ''' The comparer is case-insensitive, so ".TIF" and ".Jpg" match as well.
    ''' </summary>
    Private Shared ReadOnly RasterExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".tif", ".tiff", ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".jp2", ".img", ".asc", ".vrt"}

    ''' <summary>
    ''' Adds a version-1 benchedSurface element only when family parses as a GUID, and writes the
    ''' GUID back in "D" form, so braces are dropped and letters are lower-cased. Otherwise the node
    ''' is left unchanged. A given state becomes the element's JSON text; a Nothing state leaves the
    ''' element empty, and ReadBenchedLine treats an empty element as having no continuation.
    ''' </summary>
    Private Shared Sub WriteBenchedContinuation(node As XElement, family As String, Optional state As BenchedSurfaceContinuationState = Nothing)
        Dim familyId As Guid
        If Guid.TryParse(family, familyId) Then
            node.Add(New XElement(EntityState + "benchedSurface",
                                  New XAttribute("version", 1),
                                  New XAttribute("family", familyId.ToString("D")),
                                  If(state Is Nothing, Nothing, JsonSerializer.Serialize(Of BenchedSurfaceContinuationState)(state, BenchedContinuationJson))))
        End If
    End Sub

    ''' <summary>
    ''' Returns the normalized family GUID, or "" when the element is missing, its version is not
    ''' "1" or its family is not a GUID. AndAlso keeps state.Attribute from running when state is
    ''' Nothing.
    ''' </summary>
    Private Shared Function ReadBenchedFamily(node As XElement) As String
        Dim state As XElement = node.Element(EntityState + "benchedSurface")
        Dim familyId As Guid
        If CStr(state?.Attribute("version")) = "1" AndAlso Guid.TryParse(CStr(state.Attribute("family")), familyId) Then
            Return familyId.ToString("D")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Always overwrites BenchedSurfaceId, so a node without valid state clears it to "". The
    ''' continuation is read only for a valid family with non-blank text. Malformed JSON is
    ''' swallowed and leaves BenchedContinuation as it was.
    ''' </summary>
    Private Shared Sub ReadBenchedLine(node As XElement, group As LineGroup)
        group.BenchedSurfaceId = ReadBenchedFamily(node)
        If Not String.IsNullOrEmpty(group.BenchedSurfaceId) Then
            Dim json As String = node.Element(EntityState + "benchedSurface")?.Value
            If Not String.IsNullOrWhiteSpace(json) Then
                Try
                    group.BenchedContinuation = JsonSerializer.Deserialize(Of BenchedSurfaceContinuationState)(json, BenchedContinuationJson)
                Catch ex As JsonException
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one capa node per group that DebeExportarGrupo accepts for the mode and selection,
    ''' and numbers nodes consecutively from nextId; a skipped group uses no id. The snapshot gets
    ''' an empty item array because the capa's vertices and units travel inside the group itself,
    ''' and ImportCapaNode reads them back from there.
    ''' </summary>
    Private Shared Sub ExportCapas(project As ProyectoGeom, ns As XNamespace, children As XElement, ByRef nextId As Integer, mode As RMRXExportMode, selection As HashSet(Of EntityRef))
        For i As Integer = 0 To project.Capas.Groups.Count - 1
            Dim group As CapaGroup = project.Capas.Groups(i)
            If DebeExportarGrupo(TipoEntidad.Capa, i, group, mode, selection) Then
                Dim node As New XElement(ns + "node",
                                         New XAttribute("id", nextId),
                                         New XAttribute("name", group.Name),
                                         New XAttribute("type", "capa"),
                                         New XElement(ns + "visible", group.Visible),
                                         New XElement(ns + "active", group.Active),
                                         New XElement(EntityState + "capa",
                                                      New XAttribute("version", 1),
                                                      EntityNodeSnapshotCodec.Write(Of CapaGroup, CapaEntity)(group, Array.Empty(Of CapaEntity)())))
                ' The context is cloned through a JSON round trip so that the password is blanked
                ' on the copy and not on the open project's connection.
                Dim source As CapaDataSourceContext = TryCast(group.DataSourceContext, CapaDataSourceContext)
                If source IsNot Nothing Then
                    Dim copy As CapaDataSourceContext = JsonSerializer.Deserialize(Of CapaDataSourceContext)(JsonSerializer.Serialize(Of CapaDataSourceContext)(source))
                    If copy.DatabaseInfo?.Conexion IsNot Nothing Then
                        copy.DatabaseInfo.Conexion.Password = ""
                    End If
                    node.Add(New XElement(EntityState + "source", JsonSerializer.Serialize(Of CapaDataSourceContext)(copy)))
                End If
                children.Add(node)
                nextId += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the state version, the variant and the vertex indices before changing the project, so
    ''' a bad node throws InvalidDataException and adds nothing.
    ''' </summary>
    Private Shared Sub ImportCapaNode(project As ProyectoGeom, ns As XNamespace, node As XElement, dx As Double, dy As Double, dz As Double)
        Dim state As XElement = node.Element(EntityState + "capa")
        If state Is Nothing OrElse CStr(state.Attribute("version")) <> "1" Then
            Throw New InvalidDataException("Unsupported capa state.")
        End If
        Dim group As CapaGroup = EntityNodeSnapshotCodec.Read(Of CapaGroup, CapaEntity)(state.Value).Group
        If Not [Enum].IsDefined(GetType(CapaVariant), group.Variant) Then
            Throw New InvalidDataException("Invalid capa variant.")
        End If
        Dim source As XElement
        Dim groupIndex As Integer
        For Each unit As CapaEntity In group.Units
            ' Each of a unit's three indices must lie in 0 to Count - 1. Example: with 4 vertices,
            ' a unit that references index 4 is rejected.
            If unit.V0 < 0 OrElse unit.V1 < 0 OrElse unit.V2 < 0 OrElse unit.V0 >= group.Vertices.Count OrElse unit.V1 >= group.Vertices.Count OrElse unit.V2 >= group.Vertices.Count Then
                Throw New InvalidDataException("Invalid capa vertex reference.")
            End If
        Next
        group.Name = If(node.Attribute("name")?.Value, group.Name)
        ' A node counts as visible only if it and every enclosing node are visible, and a missing
        ' visible element counts as true. Example: a visible child under a hidden parent is
        ' imported hidden.
        group.Visible = node.AncestorsAndSelf(ns + "node").All(Function(n As XElement) ParseBool(n.Element(ns + "visible")?.Value, True))
        group.Active = ParseBool(node.Element(ns + "active")?.Value, group.Active)
        group.Deleted = False
        ' Only centers are shifted; normals and thickness are kept, because a translation changes
        ' neither.
        For i As Integer = 0 To group.Vertices.Count - 1
            Dim vertex As CapaVertex = group.Vertices(i)
            group.Vertices(i) = New CapaVertex(vertex.Id, New Point3D(vertex.Center.X + dx, vertex.Center.Y + dy, vertex.Center.Z + dz), vertex.Normal, vertex.Thickness)
        Next
        source = node.Element(EntityState + "source")
        If source IsNot Nothing Then
            group.DataSourceContext = JsonSerializer.Deserialize(Of CapaDataSourceContext)(source.Value)
        End If
        ' The index is read before Add, so it is the new group's position. Example: with 3
        ' existing groups the new group gets index 3.
        groupIndex = project.Capas.Groups.Count
        project.Capas.Groups.Add(group)
        project.EnsureDrawItem(TipoEntidad.Capa, groupIndex)
    End Sub

    ''' <summary>
    ''' Produces ASCII-encoded XML with no declaration and no indentation, followed by one zero byte
    ''' as the terminator that clipboard text readers and DecodeClipboardXml stop at.
    ''' </summary>
    Private Shared Function EncodeLegacyClipboardXml(document As XDocument) As Byte()
        Using stream As New MemoryStream()
            Using writer As XmlWriter = XmlWriter.Create(stream, New XmlWriterSettings With {.Encoding = Encoding.ASCII, .OmitXmlDeclaration = True, .Indent = False})
                document.Save(writer)
            End Using
            ' New Byte(0) {} is a one-element array, so exactly one zero byte is appended.
            Return stream.ToArray().Concat(New Byte(0) {}).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Turns clipboard bytes back into XML text and stops at the first terminator. Unicode mode
    ''' walks 2-byte units until it finds a zero pair. Otherwise a UTF-16 byte order mark switches
    ''' to UTF-16 decoding. Any other input is read up to the first zero byte as strict UTF-8, with
    ''' Windows code page 1252 as the fallback when the bytes are not valid UTF-8.
    ''' </summary>
    Private Shared Function DecodeClipboardXml(bytes As Byte(), Optional unicodeText As Boolean = False) As String
        Dim endIndex As Integer
        Dim start As Integer
        If unicodeText Then
            Dim length As Integer = 0
            ' Example: the bytes 41 00 42 00 00 00 stop with length 4 and give "AB". A trailing
            ' odd byte is never included, because length only grows by 2.
            Do While length + 1 < bytes.Length AndAlso (bytes(length) <> 0 OrElse bytes(length + 1) <> 0)
                length += 2
            Loop
            Return Encoding.Unicode.GetString(bytes, 0, length)
        Else
            If bytes.Length >= 2 Then
                If (bytes(0) = 255 AndAlso bytes(1) = 254) OrElse (bytes(0) = 254 AndAlso bytes(1) = 255) Then
                    ' With detection enabled, the byte order mark overrides the UTF-8 default, so
                    ' FF FE is read as little-endian UTF-16 and FE FF as big-endian UTF-16.
                    Using reader As New StreamReader(New MemoryStream(bytes), Encoding.UTF8, True)
                        Dim text As String = reader.ReadToEnd()
                        Dim terminator As Integer = text.IndexOf(ControlChars.NullChar)
                        Return If(terminator < 0, text, text.Substring(0, terminator))
                    End Using
                End If
            End If
            endIndex = Array.IndexOf(bytes, CByte(0))
            If endIndex < 0 Then
                endIndex = bytes.Length
            End If
            ' Skips a UTF-8 byte order mark (EF BB BF) only when it lies before the terminator.
            start = If(endIndex >= 3 AndAlso bytes(0) = 239 AndAlso bytes(1) = 187 AndAlso bytes(2) = 191, 3, 0)
            Try
                ' The throwing UTF8Encoding raises DecoderFallbackException on invalid sequences
                ' instead of putting in replacement characters, and that exception triggers the
                ' 1252 fallback below.
                Return New UTF8Encoding(False, True).GetString(bytes, start, endIndex - start)
            Catch ex As DecoderFallbackException
                Return CodePagesEncodingProvider.Instance.GetEncoding(1252).GetString(bytes, start, endIndex - start)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Clears the clipboard and publishes the document three ways: the ASCII bytes under the
    ''' registered custom format and as plain text, and a null-terminated UTF-16 copy as Unicode
    ''' text. If the clipboard cannot be opened, nothing is written and no error is raised.
    ''' </summary>
    Private Shared Sub WriteRmrxClipboard(document As XDocument)
        Dim legacy As Byte() = EncodeLegacyClipboardXml(document)
        Dim unicode As Byte() = Encoding.Unicode.GetBytes(document.ToString(SaveOptions.DisableFormatting) & vbNullChar)
        Dim format As Integer = ClipboardNative.RegisterClipboardFormat("RecMin clipboard data")
        If ClipboardWin32.OpenClipboard(IntPtr.Zero) Then
            Try
                ' EmptyClipboard removes all earlier formats, so only the three set below remain.
                ClipboardWin32.EmptyClipboard()
                SetClipboardBytes(format, legacy)
                SetClipboardBytes(ClipboardUnicodeText, unicode)
                SetClipboardBytes(ClipboardText, legacy)
            Finally
                ClipboardWin32.CloseClipboard()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Puts the bytes on the open clipboard under the format. The moveable block passes to the
    ''' system when SetClipboardData succeeds and is freed here when it fails.
    ''' </summary>
    Private Shared Sub SetClipboardBytes(format As Integer, bytes As Byte())
        Dim handle = ClipboardWin32.GlobalAlloc(ClipboardWin32.GMEM_MOVEABLE, bytes.Length)
        ' A failed allocation skips only this format; the caller still tries the other formats.
        If handle = IntPtr.Zero Then Return
        Dim target = ClipboardWin32.GlobalLock(handle)
        If target = IntPtr.Zero Then
            ClipboardWin32.GlobalFree(handle)
            Return
        End If
        Try
            System.Runtime.InteropServices.Marshal.Copy(bytes, 0, target, bytes.Length)
        Finally
            ' The block is unlocked in Finally, so it is never handed to SetClipboardData while
            ' still locked, even if the copy throws.
            ClipboardWin32.GlobalUnlock(handle)
        End Try
        If ClipboardWin32.SetClipboardData(format, handle) = IntPtr.Zero Then ClipboardWin32.GlobalFree(handle)
    End Sub

    ''' <summary>
    ''' Returns the clipboard XML text, or Nothing when the clipboard cannot be opened or none of
    ''' the three formats yields data. The custom format is tried first, then Unicode text, then
    ''' plain text, and only the Unicode format is decoded as UTF-16.
    ''' </summary>
    Public Shared Function ObtenerRMRXDesdePortapapeles() As String
        Dim format As Integer = ClipboardNative.RegisterClipboardFormat("RecMin clipboard data")
        If Not ClipboardWin32.OpenClipboard(IntPtr.Zero) Then
            Return Nothing
        Else
            Try
                Dim candidates As Integer() = New Integer() {format, ClipboardUnicodeText, ClipboardText}
                For Each candidate As Integer In candidates
                    Dim handle As IntPtr = ClipboardWin32.GetClipboardData(candidate)
                    If handle <> IntPtr.Zero Then
                        Dim pointer As IntPtr = ClipboardWin32.GlobalLock(handle)
                        If pointer <> IntPtr.Zero Then
                            Try
                                ' GlobalSize can report more bytes than were stored, so the
                                ' decoders stop at the first terminator rather than trusting the
                                ' full size.
                                Dim size As ULong = ClipboardWin32.GlobalSize(handle).ToUInt64()
                                ' Empty blocks and blocks too large for a .NET array are skipped.
                                ' Continue For still runs the Finally, so the block is unlocked
                                ' before the next format is tried.
                                If size = 0 OrElse size > Integer.MaxValue Then
                                    Continue For
                                End If
                                Dim data(CInt(size) - 1) As Byte
                                Marshal.Copy(pointer, data, 0, data.Length)
                                Return DecodeClipboardXml(data, candidate = ClipboardUnicodeText)
                            Finally
                                ClipboardWin32.GlobalUnlock(handle)
                            End Try
                        End If
                    End If
                Next
                Return Nothing
            Finally
                ' CloseClipboard runs on every path, including the early Return inside the loop.
                ClipboardWin32.CloseClipboard()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Reads zIncrement with the invariant culture. A missing element, text such as "1,5" that
    ''' NumberStyles.Float rejects, or a value that IsFinite rejects all give 0.0.
    ''' </summary>
    Private Shared Function ReadLineSurfaceZIncrement(node As XElement) As Double
        Dim value As Double
        If Double.TryParse(node.Element(EntityState + "zIncrement")?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso IsFinite(value) Then
            Return value
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' Imports a version-1 blocks snapshot and returns True. Without one it returns False and
    ''' leaves the project unchanged, so the caller can handle the node another way. The name and
    ''' visibility come from the caller, not from the node.
    ''' </summary>
    Private Shared Function ImportBlockState(project As ProyectoGeom, ns As XNamespace, node As XElement, name As String, visible As Boolean, dx As Double, dy As Double, dz As Double) As Boolean
        Dim state As XElement = node.Element(EntityState + "blocks")
        Dim snapshot As EntityNodeSnapshot(Of BlockGroup, BlockEntity)
        Dim group As BlockGroup
        Dim source As XElement
        Dim groupIndex As Integer
        Dim poses As Dictionary(Of BlockPose, BlockPose)
        If state Is Nothing OrElse CStr(state.Attribute("version")) <> "1" Then
            Return False
        Else
            snapshot = EntityNodeSnapshotCodec.Read(Of BlockGroup, BlockEntity)(state.Value)
            group = snapshot.Group
            source = node.Element(EntityState + "source")
            If source IsNot Nothing Then
                group.DataSourceContext = JsonSerializer.Deserialize(Of BlockDataSourceContext)(source.Value)
            End If
            groupIndex = project.Bloques.Groups.Count
            group.Name = name
            group.Visible = visible
            group.Active = ParseBool(node.Element(ns + "active")?.Value, group.Active)
            group.Deleted = False
            ' StartIndex points at the end of the shared block list and Count restarts at 0,
            ' because each snapshot block is added again through AddBlockToGroup.
            group.StartIndex = project.Bloques.Blocks.Count
            group.Count = 0
            ' The origin is stored as Single, so the offset loses precision: a dx of 500000.123
            ' becomes 500000.125. Block centers below are shifted in Double.
            group.OriginX += CSng(dx)
            group.OriginY += CSng(dy)
            group.OriginZ += CSng(dz)
            project.Bloques.Groups.Add(group)
            ' Blocks whose poses compare equal under BlockPose's equality all end up referencing
            ' the first such instance.
            poses = New Dictionary(Of BlockPose, BlockPose)()
            For Each block As BlockEntity In snapshot.Items
                If block.Pose IsNot Nothing Then
                    Dim pooled As BlockPose = Nothing
                    If Not poses.TryGetValue(block.Pose, pooled) Then
                        pooled = block.Pose
                        poses.Add(pooled, pooled)
                    End If
                    block.Pose = pooled
                End If
                block.Center = New Point3D(block.Center.X + dx, block.Center.Y + dy, block.Center.Z + dz)
                project.Bloques.AddBlockToGroup(groupIndex, BlockStoredColorValues.Refresh(block, group))
            Next
            project.EnsureDrawItem(TipoEntidad.Bloque, groupIndex)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the source element from a JSON clone of the block data source with the connection
    ''' password blanked, leaving the project's own context intact. Returns Nothing when the group
    ''' has no block data source; XElement construction and Add ignore a Nothing argument.
    ''' </summary>
    Private Shared Function BlockDatabaseSourceState(group As BlockGroup) As XElement
        Dim source As BlockDataSourceContext = TryCast(group.DataSourceContext, BlockDataSourceContext)
        If source Is Nothing Then
            Return Nothing
        Else
            Dim copy As BlockDataSourceContext = JsonSerializer.Deserialize(Of BlockDataSourceContext)(JsonSerializer.Serialize(Of BlockDataSourceContext)(source))
            If copy.DatabaseInfo?.Conexion IsNot Nothing Then
                copy.DatabaseInfo.Conexion.Password = ""
            End If
            Return New XElement(EntityState + "source", JsonSerializer.Serialize(Of BlockDataSourceContext)(copy))
        End If
    End Function

    ''' <summary>
    ''' Returns True for a continuation node without importing anything, because the group's first
    ''' node already carried a snapshot of all its notes. Returns False when there is no version-1
    ''' notes state, and ImportNoteNode then reads the plain text-note XML instead.
    ''' </summary>
    Private Shared Function ImportNoteState(project As ProyectoGeom, ns As XNamespace, node As XElement, dx As Double, dy As Double, dz As Double) As Boolean
        Dim state As XElement
        Dim snapshot As EntityNodeSnapshot(Of NoteGroup, NoteEntity)
        Dim group As NoteGroup
        Dim groupIndex As Integer
        If node.Element(EntityState + "continuation") IsNot Nothing Then
            Return True
        Else
            state = node.Element(EntityState + "notes")
            If state Is Nothing OrElse CStr(state.Attribute("version")) <> "1" Then
                Return False
            Else
                snapshot = EntityNodeSnapshotCodec.Read(Of NoteGroup, NoteEntity)(state.Value)
                group = snapshot.Group
                groupIndex = project.Notas.Groups.Count
                group.Name = If(node.Attribute("name")?.Value, group.Name)
                group.Visible = node.AncestorsAndSelf(ns + "node").All(Function(n As XElement) ParseBool(n.Element(ns + "visible")?.Value, True))
                group.Active = ParseBool(node.Element(ns + "active")?.Value, group.Active)
                group.Deleted = False
                ' Count restarts at 0 and StartIndex at the current end of the note list, because
                ' each note is added again through AddNoteToGroup.
                group.StartIndex = project.Notas.Notes.Count
                group.Count = 0
                project.Notas.Groups.Add(group)
                For Each note As NoteEntity In snapshot.Items
                    note.Position = New Point3D(note.Position.X + dx, note.Position.Y + dy, note.Position.Z + dz)
                    project.Notas.AddNoteToGroup(groupIndex, note)
                Next
                project.EnsureDrawItem(TipoEntidad.Nota, groupIndex)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Handles text notes that carry no snapshot. Each such node becomes a new single-note group.
    ''' Its position comes from composing the transforms of the node and its enclosing nodes, and
    ''' then adding the easting, northing and altitude offset.
    ''' </summary>
    Private Shared Sub ImportNoteNode(project As ProyectoGeom, ns As XNamespace, node As XElement, easting As Double, northing As Double, altitude As Double, defaultColor As Integer)
        Dim text As XElement
        Dim properties As XElement
        Dim position As Point3D
        Dim groupIndex As Integer
        Dim group As NoteGroup
        If Not ImportNoteState(project, ns, node, easting, northing, altitude) Then
            text = node.Element(ns + "text")
            properties = text?.Element(ns + "properties")
            If text IsNot Nothing Then
                position = New Point3D(0.0, 0.0, 0.0)
                ' AncestorsAndSelf yields the node first and then each parent, so transforms apply
                ' from innermost to outermost. Each one scales, rotates about X, then Y, then Z by
                ' angles in radians, and then translates. Example: a node translated by (10, 0, 0)
                ' inside a parent rotated by π/2 about Z ends at (0, 10, 0).
                For Each ancestor As XElement In node.AncestorsAndSelf(ns + "node")
                    Dim transform As XElement = ancestor.Element(ns + "transform")
                    Dim scale As XElement = transform?.Element(ns + "scale")
                    Dim rotation As XElement = transform?.Element(ns + "rotation")
                    Dim translation As XElement = transform?.Element(ns + "translation")
                    Dim x As Double = position.X * ParseDbl(scale?.Element(ns + "x")?.Value, 1.0)
                    Dim y As Double = position.Y * ParseDbl(scale?.Element(ns + "y")?.Value, 1.0)
                    Dim z As Double = position.Z * ParseDbl(scale?.Element(ns + "z")?.Value, 1.0)
                    Dim rx As Double = ParseDbl(rotation?.Element(ns + "x")?.Value, 0.0)
                    Dim ry As Double = ParseDbl(rotation?.Element(ns + "y")?.Value, 0.0)
                    Dim rz As Double = ParseDbl(rotation?.Element(ns + "z")?.Value, 0.0)
                    ' y1 and z1 hold the rotation about X. The rotation about Y leaves y1
                    ' unchanged, which is why the rotation about Z uses x2 and y1.
                    Dim y1 As Double = y * Math.Cos(rx) - z * Math.Sin(rx)
                    Dim z1 As Double = y * Math.Sin(rx) + z * Math.Cos(rx)
                    Dim x2 As Double = x * Math.Cos(ry) + z1 * Math.Sin(ry)
                    z = -x * Math.Sin(ry) + z1 * Math.Cos(ry)
                    x = x2 * Math.Cos(rz) - y1 * Math.Sin(rz)
                    y = x2 * Math.Sin(rz) + y1 * Math.Cos(rz)
                    position = New Point3D(x + ParseDbl(translation?.Element(ns + "x")?.Value, 0.0), y + ParseDbl(translation?.Element(ns + "y")?.Value, 0.0), z + ParseDbl(translation?.Element(ns + "z")?.Value, 0.0))
                Next
                position = New Point3D(position.X + easting, position.Y + northing, position.Z + altitude)
                groupIndex = project.Notas.AddGroup(If(node.Attribute("name")?.Value, "Nota"))
                group = project.Notas.Groups(groupIndex)
                group.Visible = node.AncestorsAndSelf(ns + "node").All(Function(n As XElement) ParseBool(n.Element(ns + "visible")?.Value, True))
                group.Active = ParseBool(node.Element(ns + "active")?.Value, True)
                group.ColorArgb = ParseRgbaToArgb(properties?.Attribute("colour")?.Value, defaultColor)
                ' Missing attributes default to Arial, size 20, not bold and not italic, and the
                ' note takes the group's colour.
                project.Notas.AddNoteToGroup(groupIndex, New NoteEntity With {
                    .Position = position,
                    .Text = If(text.Element(ns + "message")?.Value, ""),
                    .FontFamily = If(properties?.Attribute("font")?.Value, "Arial"),
                    .FontSize = ParseDbl(properties?.Attribute("fontHeight")?.Value, 20.0),
                    .Bold = ParseBool(properties?.Attribute("bold")?.Value, False),
                    .Italic = ParseBool(properties?.Attribute("italics")?.Value, False),
                    .ColorArgb = group.ColorArgb})
                project.EnsureDrawItem(TipoEntidad.Nota, groupIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exports each accepted note group. With a recovery writer set, pending children are flushed
    ''' first and the whole group is streamed as one node. Otherwise every note gets its own
    ''' textNote node: the first carries the snapshot of the whole group and the rest carry an empty
    ''' continuation marker. ImportNoteState skips those markers, so a re-import restores the group
    ''' once rather than once per note.
    ''' </summary>
    Private Shared Sub ExportNotes(project As ProyectoGeom, ns As XNamespace, children As XElement, ByRef nextId As Integer, mode As RMRXExportMode, selection As HashSet(Of EntityRef))
        Dim group As NoteGroup
        Dim notes As List(Of NoteEntity)
        Dim first As Boolean
        Dim snapshot As String
        For i As Integer = 0 To project.Notas.Groups.Count - 1
            group = project.Notas.Groups(i)
            If DebeExportarGrupo(TipoEntidad.Nota, i, group, mode, selection) Then
                If RecoveryWriter.Value IsNot Nothing Then
                    FlushRecoveryChildren(children)
                    StreamRecoveryEntityNode(Of NoteGroup, NoteEntity)(ns, group, project.Notas.GetNotesOfGroup(i), "textnote", "notes", nextId, Nothing)
                    nextId += 1
                Else
                    ' ToList makes a new list, so the placeholder added below does not reach the
                    ' project.
                    notes = project.Notas.GetNotesOfGroup(i).ToList()
                    first = True
                    ' The snapshot is taken before the placeholder is added, so an empty group
                    ' comes back empty while still writing one node to carry its snapshot.
                    snapshot = EntityNodeSnapshotCodec.Write(Of NoteGroup, NoteEntity)(group, notes)
                    If notes.Count = 0 Then
                        notes.Add(New NoteEntity With {.Text = "", .FontFamily = "Arial", .FontSize = 20.0})
                    End If
                    For Each note As NoteEntity In notes
                        ' The properties colour is the group colour when UseGroupColor is set and
                        ' the note's own colour otherwise; bold and italics are written as 1 or 0.
                        children.Add(New XElement(ns + "node",
                                                  New XAttribute("id", nextId),
                                                  New XAttribute("name", group.Name),
                                                  New XAttribute("type", "textNote"),
                                                  If(first,
                                                     New XElement(EntityState + "notes", New XAttribute("version", 1), snapshot),
                                                     New XElement(EntityState + "continuation")),
                                                  New XElement(ns + "colour", ArgbToRgba(group.ColorArgb)),
                                                  New XElement(ns + "visible", group.Visible),
                                                  New XElement(ns + "active", group.Active),
                                                  New XElement(ns + "transform",
                                                               New XElement(ns + "translation",
                                                                            New XElement(ns + "x", note.Position.X),
                                                                            New XElement(ns + "y", note.Position.Y),
                                                                            New XElement(ns + "z", note.Position.Z))),
                                                  New XElement(ns + "text",
                                                               New XAttribute("type", "fixedSize"),
                                                               New XElement(ns + "message", note.Text),
                                                               New XElement(ns + "properties",
                                                                            New XAttribute("font", note.FontFamily),
                                                                            New XAttribute("fontHeight", note.FontSize),
                                                                            New XAttribute("bold", If(note.Bold, 1, 0)),
                                                                            New XAttribute("italics", If(note.Italic, 1, 0)),
                                                                            New XAttribute("colour", ArgbToRgba(If(group.UseGroupColor, group.ColorArgb, note.ColorArgb))))),
                                                  New XElement(ns + "childNodes")))
                        ' Every note node takes the next id, so a group of three notes uses three
                        ' consecutive ids.
                        nextId += 1
                        first = False
                    Next
                End If
            End If
        Next
    End Sub

End Class
