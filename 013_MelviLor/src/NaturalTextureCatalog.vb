' Lists a fixed set of natural texture ids, serves their PNG images from embedded resources, and
' computes how a texture is laid over a triangle. IsAvailable is the gate for BaseOpacity, which
' only adjusts alpha for a valid, known texture. CreateBitmap reads through OpenImage into a
' shared cache under a lock and hands back a clone on every call, so callers own and may dispose
' their copy. Coordinates projects a triangle's three corners onto the axis plane that best faces
' it, then rotates, scales and shifts them into texture space.
Imports System.IO
Imports GarmeRen

Public NotInheritable Class NaturalTextureCatalog

    Public Shared ReadOnly Ids As IReadOnlyList(Of String) = Array.AsReadOnly(
        {"granite-grey", "granite-red", "limestone", "marble", "slate",
         "sandstone", "meadow", "scrub", "dryland", "woodland"})

    ''' <summary>
    ''' Decoded originals keyed by id with ordinal comparison; entries are only ever cloned out,
    ''' never returned directly.
    ''' </summary>
    Private Shared ReadOnly Bitmaps As New Dictionary(Of String, Drawing.Bitmap)(StringComparer.Ordinal)

    Public Shared Function IsAvailable(definition As NaturalTextureDefinition) As Boolean
        Return definition IsNot Nothing AndAlso definition.IsValid AndAlso Ids.Contains(definition.Id)
    End Function

    ''' <summary>
    ''' Returns the alpha the base layer needs once the texture's opacity is blended over it; for
    ''' example, alpha 0.5 with opacity 0.5 gives 0.25 / 0.75 ≈ 0.333. Unknown or invalid textures
    ''' and opacity at or below zero leave alpha unchanged, and full opacity hides the base
    ''' entirely.
    ''' </summary>
    Public Shared Function BaseOpacity(alpha As Double, definition As NaturalTextureDefinition) As Double
        If Not IsAvailable(definition) OrElse definition.Opacity <= 0.0 Then Return alpha
        If definition.Opacity >= 1.0 Then Return 0.0

        Return (alpha * (1.0 - definition.Opacity)) / (1.0 - (alpha * definition.Opacity))
    End Function

    ''' <summary>
    ''' Only ids from the fixed list are accepted, so resource names are always built from one of
    ''' those entries.
    ''' </summary>
    Public Shared Function OpenImage(id As String) As Stream
        If Not Ids.Contains(id) Then Throw New ArgumentException("id")

        Return GetType(NaturalTextureCatalog).Assembly.
            GetManifestResourceStream("MelviLor.Resources.NaturalTextures." & id & ".png")
    End Function

    Public Shared Function CreateBitmap(id As String) As Drawing.Bitmap
        SyncLock Bitmaps
            Dim base As Drawing.Bitmap = Nothing
            If Not Bitmaps.TryGetValue(id, base) Then
                ' The decoded image is copied into a new Bitmap so the copy no longer depends on
                ' the stream, which is disposed when the Using block ends.
                Using stream = OpenImage(id), image = Drawing.Image.FromStream(stream)
                    base = New Drawing.Bitmap(image)
                End Using
                Bitmaps.Add(id, base)
            End If

            Return DirectCast(base.Clone(), Drawing.Bitmap)
        End SyncLock
    End Function

    Public Shared Function Coordinates(a As Point3D,
                                       b As Point3D,
                                       c As Point3D,
                                       definition As NaturalTextureDefinition) As (Double, Double)()
        Dim u As New Point3D(b.X - a.X, b.Y - a.Y, b.Z - a.Z)
        Dim v As New Point3D(c.X - a.X, c.Y - a.Y, c.Z - a.Z)
        ' Absolute components of the cross product u × v, used only to find which axis the
        ' triangle's normal leans towards most.
        Dim nx = Math.Abs(u.Y * v.Z - u.Z * v.Y)
        Dim ny = Math.Abs(u.Z * v.X - u.X * v.Z)
        Dim nz = Math.Abs(u.X * v.Y - u.Y * v.X)
        ' Angle is in degrees, reduced modulo 360 and converted to radians.
        Dim angle = ((definition.Angle Mod 360.0) * Math.PI) / 180.0
        Dim cos = Math.Cos(angle)
        Dim sin = Math.Sin(angle)
        Dim result(2) As (Double, Double)
        Dim points() = {a, b, c}

        For i = 0 To 2
            Dim p = points(i)
            ' A dominant X normal projects onto (Y, Z), a dominant Z normal onto (X, Y), otherwise
            ' onto (X, Z); ties between X and Z go to (X, Y). For example, corners (0,0,0),
            ' (1,0,0) and (0,1,0) give nz = 1, so X and Y are used.
            Dim x = If(nx > nz AndAlso nx >= ny, p.Y, p.X)
            Dim y = If(nz >= nx AndAlso nz >= ny, p.Y, p.Z)
            ' Rotates the projected point by the angle and divides by Scale, so a larger Scale
            ' stretches the texture.
            result(i) = ((cos * x - sin * y) / definition.Scale,
                         (sin * x + cos * y) / definition.Scale)
        Next

        ' Shifting every corner by the integer floor of the first corner keeps the pattern aligned
        ' while keeping numbers small; a first u of 3.7 becomes 0.7 and the others move by the
        ' same 3.
        Dim minU = Math.Floor(result(0).Item1)
        Dim minV = Math.Floor(result(0).Item2)
        For i = 0 To 2
            result(i) = (result(i).Item1 - minU, result(i).Item2 - minV)
        Next

        Return result
    End Function

End Class
