' Turns project data into scene content for the 3D viewport: partial cylinders are built as
' triangles in a shared mesh accumulator, and surface groups become styled line models. Surface
' groups flow from AñadirSuperficies through CreateStyledSurfaceGeometry3D, where each segment end
' is moved into scene space by ToVec3, and the finished model is added to the viewport and
' registered. Mesh code appends to the parallel lists acc.Pos and acc.Nor and writes indices into
' acc.Ind, so those two lists must grow together for the indices to match. GetAssayNumericValue
' converts loosely typed assay values to numbers.
Imports System.Globalization
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports HelixToolkit
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.Wpf.SharpDX.Controls
Imports MelviLor
Imports GalvaRo
Imports RMFreeForms
Imports GarmeRen



Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' With a unit axis, n1 and n2 come out as unit vectors perpendicular to the axis and to each
    ''' other. Since n2 = axis × (axis × view) after normalising, it is minus the part of the view
    ''' direction that is perpendicular to the axis, so n2 points back toward the camera.
    ''' </summary>
    Private Sub BuildBasis(axisUnit As Vector3,
                       viewDir As Vector3,
                       ByRef n1 As Vector3,
                       ByRef n2 As Vector3)

        n1 = Vector3.Cross(axisUnit, viewDir)

        ' The cross product vanishes when the axis is almost parallel to the view direction, so
        ' the three-argument overload is used instead.
        If n1.LengthSquared() < 1.0E-05F Then
            BuildBasis(axisUnit, n1, n2)
            Exit Sub
        End If

        n1 = Vector3.Normalize(n1)
        n2 = Vector3.Cross(axisUnit, n1) : n2 = Vector3.Normalize(n2)
    End Sub

    Private Sub AppendHalfCylinder(acc As MeshAcc,
                               pA As Vector3, pB As Vector3,
                               radius As Double,
                               thetaDiv As Integer,
                               startAngle As Double, sweepAngle As Double,
                               capStart As Boolean, capEnd As Boolean)

        Dim ax As Vector3 = pB - pA
        ' Segments of length 0.0001 or less add nothing.
        If ax.Length() <= 0.0001F Then Exit Sub
        Dim u As Vector3 = Vector3.Normalize(ax)
        ' Orienting the basis by the camera's look direction makes angle π/2 face the viewer.
        Dim v As Vector3 = Vector3.Normalize(viewport.Camera.LookDirection.ToVector3())

        Dim n1 As Vector3
        Dim n2 As Vector3

        BuildBasis(u, v, n1, n2)

        Dim iA As New List(Of Integer)()
        Dim iB As New List(Of Integer)()

        ' Adds thetaDiv + 1 ring positions at each end, with A and B added in turn. For example,
        ' startAngle 0, sweepAngle π and thetaDiv 4 give angles 0, π/4, π/2, 3π/4 and π, so ten
        ' vertices run from n1 through n2 (toward the camera) to −n1.
        For j As Integer = 0 To thetaDiv

            Dim th As Double = startAngle + sweepAngle * j / thetaDiv
            Dim ct As Single = CSng(Math.Cos(th))
            Dim st As Single = CSng(Math.Sin(th))

            ' qr is already unit length because n1 and n2 are orthonormal, so n is the outward
            ' radial normal shared by both ends.
            Dim qr As Vector3 = ct * n1 + st * n2
            Dim n As Vector3 = Vector3.Normalize(qr)

            Dim a0 As Vector3 = pA + CSng(radius) * qr
            Dim b0 As Vector3 = pB + CSng(radius) * qr

            ' Each index is the count of Pos before the add, which matches the new vertex only
            ' while Nor is appended in step.
            Dim idxA As Integer = acc.Pos.Count
            acc.Pos.Add(a0)
            acc.Nor.Add(n)
            iA.Add(idxA)

            Dim idxB As Integer = acc.Pos.Count
            acc.Pos.Add(b0)
            acc.Nor.Add(n)
            iB.Add(idxB)
        Next

        ' Each angular span becomes a quad split into two triangles, giving 2 × thetaDiv side
        ' triangles.
        For j As Integer = 0 To thetaDiv - 1

            Dim a1 As Integer = iA(j)
            Dim a2 As Integer = iA(j + 1)
            Dim b1 As Integer = iB(j)
            Dim b2 As Integer = iB(j + 1)

            AddTri(acc, a1, b1, b2)
            AddTri(acc, a1, b2, a2)
        Next

        ' Closes the open start edge with a flat rectangle from the rim down to the axis. The
        ' vertices are copied so this face gets its own normal, perpendicular to the axis and to
        ' the start radial normal, instead of the smooth side normals.
        Dim ts As Integer = iA(0), tb As Integer = iB(0)
        Dim pS0 As Vector3 = acc.Pos(ts), pS1 As Vector3 = acc.Pos(tb)
        Dim sna As Vector3 = acc.Nor(ts)
        Dim nI As Vector3 = Vector3.Normalize(Vector3.Cross(u, sna))

        Dim si0 = acc.Pos.Count : acc.Pos.Add(acc.Pos(ts)) : acc.Nor.Add(nI)
        Dim si1 = acc.Pos.Count : acc.Pos.Add(acc.Pos(tb)) : acc.Nor.Add(nI)
        Dim siB = acc.Pos.Count : acc.Pos.Add(pB) : acc.Nor.Add(nI)
        Dim siA = acc.Pos.Count : acc.Pos.Add(pA) : acc.Nor.Add(nI)
        AddTri(acc, si0, si1, siB) : AddTri(acc, si0, siB, siA)

        ' Same for the end edge, but the cross product and the triangle order are reversed
        ' relative to the start face.
        Dim te As Integer = iA.Last(), teb As Integer = iB.Last()
        Dim na2 As Vector3 = acc.Nor(te)
        Dim nE As Vector3 = Vector3.Normalize(Vector3.Cross(na2, u))

        Dim se0 = acc.Pos.Count : acc.Pos.Add(acc.Pos(te)) : acc.Nor.Add(nE)
        Dim se1 = acc.Pos.Count : acc.Pos.Add(acc.Pos(teb)) : acc.Nor.Add(nE)
        Dim seB = acc.Pos.Count : acc.Pos.Add(pB) : acc.Nor.Add(nE)
        Dim seA = acc.Pos.Count : acc.Pos.Add(pA) : acc.Nor.Add(nE)
        AddTri(acc, se0, seB, se1) : AddTri(acc, se0, seA, seB)

        ' The cap is a fan around pA that covers only the swept sector, so a sweep of π gives a
        ' half disc. Ring vertices are copied so they can carry the flat normal −u.
        If capStart Then
            Dim ci = acc.Pos.Count : acc.Pos.Add(pA) : acc.Nor.Add(-u)
            Dim cring As New List(Of Integer)
            For Each idx In iA
                cring.Add(acc.Pos.Count) : acc.Pos.Add(acc.Pos(idx)) : acc.Nor.Add(-u)
            Next
            For j = 0 To thetaDiv - 1
                AddTri(acc, ci, cring(j + 1), cring(j))
            Next
        End If

        ' The end cap uses normal +u and the opposite winding to the start cap.
        If capEnd Then
            Dim ce = acc.Pos.Count : acc.Pos.Add(pB) : acc.Nor.Add(u)
            Dim cring2 As New List(Of Integer)
            For Each idx In iB
                cring2.Add(acc.Pos.Count) : acc.Pos.Add(acc.Pos(idx)) : acc.Nor.Add(u)
            Next
            For j = 0 To thetaDiv - 1
                AddTri(acc, ce, cring2(j), cring2(j + 1))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends one triangle as three indices into acc.Pos. Nothing checks that they are in range.
    ''' </summary>
    Private Sub AddTri(acc As MeshAcc, a As Integer, b As Integer, c As Integer)
        acc.Ind.Add(a) : acc.Ind.Add(b) : acc.Ind.Add(c)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing assay, a null value or text that cannot be parsed.
    ''' </summary>
    Private Function GetAssayNumericValue(assayValue As SondeoAssayValue) As Double?
        If assayValue Is Nothing Then Return Nothing

        Dim raw = assayValue.Value
        If raw Is Nothing OrElse raw Is DBNull.Value Then Return Nothing

        ' Only these exact boxed types take the direct path. Other numeric types, such as Short,
        ' go through the parse path below.
        If TypeOf raw Is Double Then Return CDbl(raw)
        If TypeOf raw Is Single Then Return CDbl(CSng(raw))
        If TypeOf raw Is Decimal Then Return CDbl(CDec(raw))
        If TypeOf raw Is Integer Then Return CInt(raw)
        If TypeOf raw Is Long Then Return CLng(raw)

        Dim parsed As Double
        ' Any other value is formatted and parsed with the invariant culture, so '.' is the
        ' decimal point. For example, " 1.5E2 " gives 150. Then the current culture is tried, and
        ' only then invariant thousands separators. Values that cannot be parsed return Nothing.
        If Double.TryParse(Convert.ToString(raw, CultureInfo.InvariantCulture),
                        NumberStyles.Integer Or NumberStyles.AllowLeadingSign Or
                        NumberStyles.AllowDecimalPoint Or
                        NumberStyles.AllowExponent Or NumberStyles.AllowLeadingWhite Or
                        NumberStyles.AllowTrailingWhite,
                        CultureInfo.InvariantCulture,
                        parsed) OrElse
           Double.TryParse(Convert.ToString(raw, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.CurrentCulture, parsed) OrElse
           Double.TryParse(Convert.ToString(raw, CultureInfo.InvariantCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Añade los puntos del grupo con su estilo.
    ''' </summary>
    Private Sub AñadirPuntos(groupIndex As Integer)
        AddStyledPoints(groupIndex)
    End Sub

    ''' <summary>
    ''' Groups that are out of range, deleted, hidden, not flagged for rendering, empty or drawn
    ''' with no line style add nothing.
    ''' </summary>
    Private Sub AñadirSuperficies(groupIndex As Integer)
        Dim manager = _proyecto?.Superficies
        If manager Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= manager.Groups.Count Then Exit Sub

        Dim gr = manager.Groups(groupIndex)
        If gr Is Nothing OrElse gr.Deleted OrElse Not gr.Visible OrElse Not gr.RenderFlag OrElse gr.Count <= 0 OrElse gr.LineType = LineStrokeStyle.None Then Exit Sub

        Dim geo = CreateStyledSurfaceGeometry3D(manager, groupIndex, CInt(gr.LineType))
        ' A group whose segments yield no positions adds no model, and this includes line type 5.
        If geo Is Nothing OrElse geo.Positions Is Nothing OrElse geo.Positions.Count = 0 Then Exit Sub

        ' A colour of 0 in the group means that the manager's default colour is used.
        Dim baseColor = ArgbToMediaColor(If(gr.ColorArgb <> 0, gr.ColorArgb, manager.DefaultColor))
        ' Inactive groups keep their colour but use alpha 75 of 255.
        If Not gr.Active Then baseColor = System.Windows.Media.Color.FromArgb(75, baseColor.R, baseColor.G, baseColor.B)

        Dim model As New LineGeometryModel3D() With {
            .Geometry = geo,
            .Color = baseColor,
            .Thickness = Math.Max(0.5, gr.LineWidth * LineThickness3DFactor)
        }
        viewport.Items.Add(model)
        ' The key uses the group index and an empty string, so each surface group has one key.
        RegisterModel(New EntityKey(TipoEntidad.Superficie, groupIndex, ""), model)
    End Sub

    Private Function CreateStyledSurfaceGeometry3D(manager As SurfaceManager,
                                               groupIndex As Integer,
                                               lineType As Integer) As LineGeometry3D

        Dim positions As New Vector3Collection()
        Dim indices As New IntCollection()

        ' Line type 5 returns an empty geometry before any pattern lookup.
        If lineType = 5 Then Return New LineGeometry3D() With {.Positions = positions, .Indices = indices}

        Dim dashArray = GetLinePattern3D(lineType)

        ' With no dash pattern, each segment becomes one plain line piece.
        If dashArray Is Nothing OrElse dashArray.Length = 0 Then
            For Each seg In manager.GetSegmentsOfGroup(groupIndex)
                AddLineGeometrySegment(positions, indices, ToVec3(seg.StartPoint), ToVec3(seg.EndPoint))
            Next
            Return New LineGeometry3D() With {.Positions = positions, .Indices = indices}

        Else
            ' The pattern unit grows with the scene radius. For example, a _radius of 200 gives
            ' 0.5, so a dash entry of 4 spans 2 scene units. The floor of 0.0001 stops the unit
            ' from reaching zero.
            Dim lSimb As Single = Math.Max(0.0001F, _radius * 0.0025F)

            Dim phase As Integer = 0

            ' The same phase and remaining variables go to every segment call. They start at the
            ' first pattern entry, scaled by the unit.
            Dim remaining As Single = dashArray(0) * lSimb

            For Each seg In manager.GetSegmentsOfGroup(groupIndex)
                AddPatternedLineSegment(positions, indices, ToVec3(seg.StartPoint),
                                        ToVec3(seg.EndPoint), dashArray, lSimb, phase, remaining)
            Next
            Return New LineGeometry3D() With {.Positions = positions, .Indices = indices}
        End If

    End Function

    Private Function ToVec3(p As GarmeRen.Point3D) As Vector3
        ' The centre is subtracted before narrowing to Single, so only the offset from _center
        ' loses precision.
        Return New Vector3(CSng(p.X - _center.X), CSng(p.Y - _center.Y), CSng(p.Z - _center.Z))
    End Function

    ''' <summary>The inverse of ToVec3: a scene position back in project coordinates.</summary>
    Private Function FromVector3(v As Vector3) As GarmeRen.Point3D
        Return New GarmeRen.Point3D(v.X + _center.X, v.Y + _center.Y, v.Z + _center.Z)
    End Function

End Class
