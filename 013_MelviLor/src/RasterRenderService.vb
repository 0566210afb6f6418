' Turns a world-coordinate rectangle of a GDAL raster into a premultiplied-ARGB Bitmap and reports
' where that bitmap sits in source pixels and world space. ReadWindow converts the world rectangle
' to a clamped pixel window, then ReadDatasetWindow resamples the bands through GDAL and
' ReadTransparency folds alpha bands, palettes and GDAL masks into one alpha array. When the
' texture layer asks for it, ApplyBlackTransparency then clears near-black pixels, either
' everywhere or only where GetBorderMask's flood fill shows them connected to the image edge.
' Border masks are cached per file state and tolerance in a small shared dictionary guarded by one
' lock.
Imports System.Drawing.Imaging
Imports OSGeo.GDAL
Imports GarmeRen

''' <summary>
''' Result of one ReadWindow call; the Bitmap covers the integer pixel window, so callers should
''' place it with the World* corners rather than the requested world rectangle.
''' </summary>
Public Class RasterRenderResult
    ''' <summary>
    ''' Premultiplied 32-bit ARGB image whose size is the target size after clamping to the source
    ''' window; the caller owns it and must dispose it.
    ''' </summary>
    Public Property Bitmap As Bitmap

    ''' <summary>原始影像裁切區域左上角的 X 像素座標。</summary>
    Public Property SourceX As Integer

    ''' <summary>原始影像裁切區域左上角的 Y 像素座標。</summary>
    Public Property SourceY As Integer

    ''' <summary>原始影像裁切區域在 X 方向實際取得的像素數。</summary>
    Public Property SourceWidth As Integer

    ''' <summary>原始影像裁切區域在 Y 方向實際取得的像素數。</summary>
    Public Property SourceHeight As Integer

    ''' <summary>原始裁切區域左上角對應的世界座標。</summary>
    Public Property WorldTopLeft As Point3D

    ''' <summary>原始裁切區域右上角對應的世界座標。</summary>
    Public Property WorldTopRight As Point3D

    ''' <summary>原始裁切區域左下角對應的世界座標。</summary>
    Public Property WorldBottomLeft As Point3D

    ''' <summary>本次讀取所選用的 overview 數量；0 表示原始影像。</summary>
    Public Property OverviewCount As Integer

    ''' <summary>正規化原始影像後，單一像素在世界座標 X 方向覆蓋的範圍(世界單位/像素)。</summary>
    Public Property SourcePixelSizeX As Double

    ''' <summary>正規化原始影像後，單一像素在世界座標 Y 方向覆蓋的範圍(世界單位/像素)。</summary>
    Public Property SourcePixelSizeY As Double

    ''' <summary>目標輸出畫面中，單一顯示像素在世界座標 X 方向上所代表的範圍(世界單位/像素)。</summary>
    Public Property RequestedWorldUnitsPerPixelX As Double

    ''' <summary>目標輸出畫面中，單一顯示像素在世界座標 Y 方向上所代表的範圍(世界單位/像素)。</summary>
    Public Property RequestedWorldUnitsPerPixelY As Double
End Class

Public NotInheritable Class RasterRenderService

    ''' <summary>
    ''' All members are Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Downsampled flood-fill result for a whole raster: Pixels is row-major, Width*Height long,
    ''' 255 for near-black pixels connected to the image edge and 0 elsewhere.
    ''' </summary>
    Private Class BorderMask
        Public Width As Integer
        Public Height As Integer
        Public Pixels As Byte()
    End Class

    ''' <summary>
    ''' Guards both lookup and construction in BorderMasks, so concurrent callers build each mask
    ''' once and never see a half-filled dictionary.
    ''' </summary>
    Private Shared ReadOnly BorderGate As New Object()
    ''' <summary>
    ''' Keyed by path, size, write times and tolerance; holds at most four masks.
    ''' </summary>
    Private Shared ReadOnly BorderMasks As New Dictionary(Of String, BorderMask)

    ''' <summary>將影像裁切視窗讀入記憶體，並轉成帶透明通道的 Bitmap。</summary>
    Public Shared Function ReadWindow(ByVal raster As RasterImageEntity, ByVal worldMinX As Double, ByVal worldMinY As Double, ByVal worldMaxX As Double, ByVal worldMaxY As Double, ByVal targetWidth As Integer, ByVal targetHeight As Integer, Optional ByVal texture As TriangleTextureLayer = Nothing) As RasterRenderResult
        ' Every unusable input yields Nothing rather than an exception, so callers only need a
        ' null check.
        If raster Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(raster.FilePath) Then Return Nothing
        If IO.File.Exists(raster.FilePath) = False Then Return Nothing
        If raster.PixelWidth <= 0 OrElse raster.PixelHeight <= 0 Then Return Nothing
        If targetWidth <= 0 OrElse targetHeight <= 0 Then Return Nothing

        Dim p1x, p1y, p2x, p2y, p3x, p3y, p4x, p4y As Double

        ' All four corners are mapped because the pixel grid may be rotated relative to world
        ' axes; the bounding box of the four results covers the whole request.
        If raster.TryWorldToPixel(worldMinX, worldMaxY, p1x, p1y) = False Then Return Nothing '左上
        If raster.TryWorldToPixel(worldMaxX, worldMaxY, p2x, p2y) = False Then Return Nothing '右上
        If raster.TryWorldToPixel(worldMaxX, worldMinY, p3x, p3y) = False Then Return Nothing '右下
        If raster.TryWorldToPixel(worldMinX, worldMinY, p4x, p4y) = False Then Return Nothing '左下

        Dim minX, maxX, minY, maxY As Double

        minX = Math.Min(Math.Min(p1x, p2x), Math.Min(p3x, p4x))
        maxX = Math.Max(Math.Max(p1x, p2x), Math.Max(p3x, p4x))
        minY = Math.Min(Math.Min(p1y, p2y), Math.Min(p3y, p4y))
        maxY = Math.Max(Math.Max(p1y, p2y), Math.Max(p3y, p4y))

        ' 半開區間: 左/上 向下取整，右/下 向上取整, 確保無重疊顯示
        Dim sourceX = CInt(Math.Floor(minX))
        ' Example: corners mapping to x in 10.3..20.7 give sourceX 10 and sourceMaxX 21, a window
        ' 11 pixels wide.
        Dim sourceY = CInt(Math.Floor(minY))
        Dim sourceMaxX = CInt(Math.Ceiling(maxX))
        Dim sourceMaxY = CInt(Math.Ceiling(maxY))

        ' Clamping to the raster extent means a request partly outside the image reads only the
        ' overlap; one entirely outside gives zero width and returns Nothing below.
        sourceX = Math.Max(0, sourceX)
        sourceY = Math.Max(0, sourceY)
        sourceMaxX = Math.Min(raster.PixelWidth, sourceMaxX)
        sourceMaxY = Math.Min(raster.PixelHeight, sourceMaxY)

        Dim sourceWidth = sourceMaxX - sourceX
        Dim sourceHeight = sourceMaxY - sourceY

        If sourceWidth <= 0 OrElse sourceHeight <= 0 Then Return Nothing

        ' The output is never larger than the source window, so no upsampling happens here;
        ' requesting 50 pixels from an 11-pixel window yields an 11-pixel-wide bitmap.
        targetWidth = Math.Max(1, Math.Min(targetWidth, sourceWidth))
        targetHeight = Math.Max(1, Math.Min(targetHeight, sourceHeight))

        ' The dataset is opened per call and closed by Using on every path, including the early
        ' returns.
        Using ds = Gdal.Open(raster.FilePath, Access.GA_ReadOnly)
            If ds Is Nothing Then Return Nothing
            If ds.RasterCount <= 0 Then Return Nothing

            Dim overviewCount As Integer = 0
            Using band = ds.GetRasterBand(1)
                ' The overview count of band 1 is only reported in the result; it does not select
                ' which level is read.
                overviewCount = band.GetOverviewCount()
            End Using

            ' GDAL resamples the source window to the target size during the read.
            Dim bitmap = ReadDatasetWindow(ds, sourceX, sourceY, sourceWidth, sourceHeight, targetWidth, targetHeight)
            If bitmap Is Nothing Then Return Nothing

            If texture IsNot Nothing Then
                If texture.BlackTransparency <> TextureBlackTransparency.Off Then
                    Try
                        ' Any failure here disposes the bitmap before rethrowing, since it would
                        ' otherwise be leaked after the dataset closes.
                        ApplyBlackTransparency(bitmap, ds, raster.FilePath, sourceX, sourceY, sourceWidth, sourceHeight, texture)
                    Catch
                        bitmap.Dispose()
                        Throw
                    End Try
                End If
            End If

            ' Pixel size is the length of the per-column step vector (GT1, GT4) and per-row step
            ' vector (GT2, GT5), so it stays correct under rotation.
            Dim sourcePixelSizeX = Math.Sqrt(raster.GT1 * raster.GT1 + raster.GT4 * raster.GT4)
            Dim sourcePixelSizeY = Math.Sqrt(raster.GT2 * raster.GT2 + raster.GT5 * raster.GT5)
            ' Uses the clamped target width: a 1000-unit request for 800 pixels over a 200-pixel
            ' window gives 1000/200 = 5 units per pixel.
            Dim requestedWorldUnitsPerPixelX = (worldMaxX - worldMinX) / Math.Max(1, targetWidth)
            Dim requestedWorldUnitsPerPixelY = (worldMaxY - worldMinY) / Math.Max(1, targetHeight)

            Return New RasterRenderResult With {
            .Bitmap = bitmap,
            .SourceX = sourceX,
            .SourceY = sourceY,
            .SourceWidth = sourceWidth,
            .SourceHeight = sourceHeight,
            .WorldTopLeft = raster.PixelToWorld(sourceX, sourceY),
            .WorldTopRight = raster.PixelToWorld(sourceX + sourceWidth, sourceY),
            .WorldBottomLeft = raster.PixelToWorld(sourceX, sourceY + sourceHeight),
            .OverviewCount = overviewCount,
            .SourcePixelSizeX = sourcePixelSizeX,
            .SourcePixelSizeY = sourcePixelSizeY,
            .RequestedWorldUnitsPerPixelX = requestedWorldUnitsPerPixelX,
            .RequestedWorldUnitsPerPixelY = requestedWorldUnitsPerPixelY
            }
        End Using
    End Function

    ''' <summary>
    ''' Reads red, green, blue and alpha as separate byte planes of targetWidth*targetHeight, then
    ''' interleaves them into a locked Bitmap buffer in BGRA order.
    ''' </summary>
    Private Shared Function ReadDatasetWindow(ByVal dataset As Dataset, ByVal sourceX As Integer, ByVal sourceY As Integer, ByVal sourceWidth As Integer, ByVal sourceHeight As Integer, ByVal targetWidth As Integer, ByVal targetHeight As Integer) As Bitmap
        Dim pixelCount = targetWidth * targetHeight
        If pixelCount <= 0 Then Return Nothing

        Dim red(pixelCount - 1) As Byte
        Dim green(pixelCount - 1) As Byte
        Dim blue(pixelCount - 1) As Byte
        Dim alpha(pixelCount - 1) As Byte
        ' Opaque by default; ReadTransparency only lowers alpha where the data says so.
        FillArray(alpha, CByte(255))

        ' Three or more bands are taken as RGB from bands 1 to 3; otherwise band 1 is gray and
        ' copied into all three colour planes.
        If dataset.RasterCount >= 3 Then
            Using redBand = dataset.GetRasterBand(1)
                redBand.ReadRaster(sourceX, sourceY, sourceWidth, sourceHeight, red, targetWidth, targetHeight, 0, 0)
            End Using

            Using greenBand = dataset.GetRasterBand(2)
                greenBand.ReadRaster(sourceX, sourceY, sourceWidth, sourceHeight, green, targetWidth, targetHeight, 0, 0)
            End Using

            Using blueBand = dataset.GetRasterBand(3)
                blueBand.ReadRaster(sourceX, sourceY, sourceWidth, sourceHeight, blue, targetWidth, targetHeight, 0, 0)
            End Using
        Else
            Using grayBand = dataset.GetRasterBand(1)
                grayBand.ReadRaster(sourceX, sourceY, sourceWidth, sourceHeight, red, targetWidth, targetHeight, 0, 0)
            End Using

            Buffer.BlockCopy(red, 0, green, 0, red.Length)
            Buffer.BlockCopy(red, 0, blue, 0, red.Length)
        End If

        ' Must run before packing because it can rewrite colours (palette) as well as alpha.
        ReadTransparency(dataset, sourceX, sourceY, sourceWidth, sourceHeight, targetWidth, targetHeight, red, green, blue, alpha)

        Dim bitmap As New Bitmap(targetWidth, targetHeight, PixelFormat.Format32bppPArgb)
        Dim bitmapRectangle As New Rectangle(0, 0, targetWidth, targetHeight)
        Dim bitmapData = bitmap.LockBits(bitmapRectangle, ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb)

        Try
            ' The row stride may include padding beyond width*4, so offsets use the stride rather
            ' than targetWidth*4.
            Dim destinationStride As Integer = Math.Abs(bitmapData.Stride)
            Dim pixelBytes(destinationStride * targetHeight - 1) As Byte

            For y = 0 To targetHeight - 1
                Dim imageRow = y * targetWidth
                Dim bitmapRow = y * destinationStride

                For x = 0 To targetWidth - 1
                    Dim imageIndex = imageRow + x
                    Dim bitmapIndex = bitmapRow + x * 4
                    Dim pixelAlpha As Integer = alpha(imageIndex)

                    'GDAL 的 RGB 通道是未乘上透明度的顏色，透明度只是額外的通道
                    'Format32bppPArgb 緩衝需要預先乘上透明度的顏色

                    ' 依透明度調整到 0-255，要寫入 Bitmap.Format32bppPArgb 影像緩衝內
                    ' alpha=0 時，所有通道都是 0，不論輸入的原始 blue 值是什麼
                    pixelBytes(bitmapIndex) = CByte((blue(imageIndex) * pixelAlpha + 127) \ 255)       ' blue
                    ' Adding 127 before the integer division rounds to nearest: blue 200 with
                    ' alpha 128 gives (25600+127)\255 = 100.
                    pixelBytes(bitmapIndex + 1) = CByte((green(imageIndex) * pixelAlpha + 127) \ 255)  ' green
                    pixelBytes(bitmapIndex + 2) = CByte((red(imageIndex) * pixelAlpha + 127) \ 255)    ' red
                    pixelBytes(bitmapIndex + 3) = alpha(imageIndex)                             ' alpha
                Next
            Next

            ' The whole buffer is copied in one call instead of writing each pixel to unmanaged
            ' memory.
            Runtime.InteropServices.Marshal.Copy(pixelBytes, 0, bitmapData.Scan0, pixelBytes.Length)
        Finally
            ' Unlocking in Finally keeps the bitmap usable even if the copy throws.
            bitmap.UnlockBits(bitmapData)
        End Try

        Return bitmap
    End Function

    ''' <summary>
    ''' Works on the already-resampled planes of length w*h in three stages: an explicit alpha band,
    ''' a palette on band 1, then GDAL mask bands of the colour bands.
    ''' </summary>
    Private Shared Sub ReadTransparency(ByVal ds As Dataset, ByVal sx As Integer, ByVal sy As Integer,
                                         ByVal sw As Integer, ByVal sh As Integer,
                                         ByVal w As Integer, ByVal h As Integer,
                                         ByVal red() As Byte, ByVal green() As Byte, ByVal blue() As Byte,
                                         ByVal alpha() As Byte)
        Dim count = alpha.Length
        Dim colorBands As New List(Of Integer)()

        For bi = 1 To ds.RasterCount
            Using band = ds.GetRasterBand(bi)
                ' An alpha band overwrites the default alpha directly and is excluded from
                ' colorBands.
                If band.GetRasterColorInterpretation() = ColorInterp.GCI_AlphaBand Then
                    If band.DataType = DataType.GDT_Byte Then
                        band.ReadRaster(sx, sy, sw, sh, alpha, w, h, 0, 0)
                    Else
                        Dim alphaValues(count - 1) As Double
                        band.ReadRaster(sx, sy, sw, sh, alphaValues, w, h, 0, 0)
                        ' Non-byte alpha is scaled by its type's maximum; floats are treated as
                        ' 0..1. Example: UInt16 value 32768 becomes Round(32768*255/65535) = 128.
                        Dim maxV As Double = If(band.DataType = DataType.GDT_UInt16, 65535.0,
                                        If(band.DataType = DataType.GDT_UInt32, 4294967295.0,
                                        If(band.DataType = DataType.GDT_Float32 OrElse band.DataType = DataType.GDT_Float64, 1.0, 255.0)))
                        For i = 0 To count - 1
                            ' NaN or infinite alpha values become fully transparent.
                            alpha(i) = CByte(Math.Round(Clamp(If(IsFinite(alphaValues(i)), alphaValues(i) * 255 / maxV, 0.0), 0.0, 255.0)))
                        Next
                    End If
                    Continue For
                End If

                ' Collects the first three non-alpha bands for RGB data, or just one otherwise,
                ' for the mask pass below.
                If colorBands.Count < If(ds.RasterCount >= 3, 3, 1) Then
                    colorBands.Add(bi)
                End If
            End Using
        Next

        Using band = ds.GetRasterBand(1)
            ' Palette colours replace the gray values that ReadDatasetWindow copied from band 1's
            ' raw indexes.
            If band.GetRasterColorInterpretation() = ColorInterp.GCI_PaletteIndex Then
                Using colorTable = band.GetRasterColorTable()
                    If colorTable IsNot Nothing Then
                        ' Entries are flattened to four bytes each so the per-pixel loop avoids
                        ' creating ColorEntry objects.
                        Dim palette(colorTable.GetCount() * 4 - 1) As Byte

                        For i = 0 To colorTable.GetCount() - 1
                            Using colorEntry = colorTable.GetColorEntry(i)
                                palette(i * 4) = CByte(Clamp(CInt(colorEntry.c1), 0, 255))
                                palette(i * 4 + 1) = CByte(Clamp(CInt(colorEntry.c2), 0, 255))
                                palette(i * 4 + 2) = CByte(Clamp(CInt(colorEntry.c3), 0, 255))
                                palette(i * 4 + 3) = CByte(Clamp(CInt(colorEntry.c4), 0, 255))
                            End Using
                        Next

                        Dim indexes(count - 1) As Integer
                        ' Indexes are read as integers so indexes above 255 stay distinct.
                        band.ReadRaster(sx, sy, sw, sh, indexes, w, h, 0, 0)

                        For i = 0 To count - 1
                            Dim colorIndex = indexes(i)

                            ' An index with no palette entry is made fully transparent.
                            If colorIndex < 0 OrElse colorIndex >= colorTable.GetCount() Then
                                alpha(i) = 0
                            Else
                                Dim p = colorIndex * 4
                                red(i) = palette(p)
                                green(i) = palette(p + 1)
                                blue(i) = palette(p + 2)
                                ' Combines the existing alpha with the palette alpha: 255 with
                                ' palette alpha 128 gives 128.
                                alpha(i) = CByte(CInt(alpha(i)) * palette(p + 3) \ 255)
                            End If
                        Next
                    End If
                End Using
            End If
        End Using

        ' Starts at 0 and takes the per-pixel maximum, so a pixel ends transparent only when every
        ' per-band mask marks it 0.
        Dim combinedMask(count - 1) As Byte
        Dim maskBandFound = False

        For Each bi In colorBands
            Using band = ds.GetRasterBand(bi)
                Dim maskFlags = band.GetMaskFlags()

                ' GMF_ALPHA=4 => 遮罩來自透明波段，已於上方讀取
                If (maskFlags And 4) <> 0 Then
                    Continue For
                End If

                ' GMF_ALL_VALID=1 => 全部像素有效
                If (maskFlags And 1) <> 0 Then
                    ' An all-valid band pushes every entry to 255, so no later per-band mask can
                    ' make a pixel transparent.
                    FillArray(combinedMask, CByte(255))
                    Continue For
                End If

                Using maskBand = band.GetMaskBand()
                    Dim rowMask(count - 1) As Byte
                    maskBand.ReadRaster(sx, sy, sw, sh, rowMask, w, h, 0, 0)

                    ' GMF_PER_DATASET=2 => 單一遮罩，0=透明
                    If (maskFlags And 2) <> 0 Then
                        For i = 0 To count - 1
                            If rowMask(i) = 0 Then alpha(i) = 0
                        Next
                        ' A per-dataset mask is shared by all bands, so it is applied once and the
                        ' remaining bands are skipped.
                        Return
                    End If

                    ' 依波段有各自的遮罩, 0=透明
                    maskBandFound = True

                    For i = 0 To count - 1
                        combinedMask(i) = Math.Max(combinedMask(i), rowMask(i))
                    Next
                End Using
            End Using
        Next

        ' Without any real per-band mask the combined array is ignored, so the all-zero start
        ' never hides pixels.
        If maskBandFound Then
            For i = 0 To count - 1
                If combinedMask(i) = 0 Then alpha(i) = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tests a premultiplied BGRA pixel as black after undoing premultiplication: with tolerance 10
    ''' and alpha 128, each channel must be at most 1280/255, i.e. 5; fully transparent pixels
    ''' always count as black.
    ''' </summary>
    Private Shared Function BlackPixel(ByVal bytes() As Byte, ByVal offset As Integer, ByVal tolerance As Integer) As Boolean
        Dim pixelAlpha = CInt(bytes(offset + 3))
        Return pixelAlpha = 0 OrElse (bytes(offset) * 255 <= tolerance * pixelAlpha AndAlso
                                      bytes(offset + 1) * 255 <= tolerance * pixelAlpha AndAlso
                                      bytes(offset + 2) * 255 <= tolerance * pixelAlpha)
    End Function

    ''' <summary>
    ''' Builds or returns a cached mask of near-black regions touching the image edge, computed over
    ''' the whole dataset so a window's decision does not depend on how it was cropped.
    ''' </summary>
    Private Shared Function GetBorderMask(ByVal ds As Dataset, ByVal path As String, ByVal tolerance As Integer) As BorderMask
        Dim file As New IO.FileInfo(path)
        Dim mask As New IO.FileInfo(path & ".msk")
        Dim aux As New IO.FileInfo(path & ".aux.xml")

        ' Any change to the raster's size or write time, to its sidecar files, or to the tolerance
        ' produces a new key and so a fresh mask; missing sidecars contribute 0.
        Dim key = $"{IO.Path.GetFullPath(path)}|{file.Length}|{file.LastWriteTimeUtc.Ticks}|{tolerance}|{If(mask.Exists, mask.LastWriteTimeUtc.Ticks, 0)}|{If(aux.Exists, aux.LastWriteTimeUtc.Ticks, 0)}"

        SyncLock BorderGate
            Dim border As BorderMask = Nothing
            If BorderMasks.TryGetValue(key, border) Then Return border

            Dim maxSize = 2048.0
            ' The longer side is limited to 2048 pixels: a 10000x5000 raster gives scale 0.2048
            ' and a 2048x1024 mask.
            Dim scale = Math.Min(1.0, maxSize / Math.Max(ds.RasterXSize, ds.RasterYSize))
            Dim width = Math.Max(1, CInt(Math.Ceiling(ds.RasterXSize * scale)))
            Dim height = Math.Max(1, CInt(Math.Ceiling(ds.RasterYSize * scale)))

            ' Reuses the normal read path so the mask sees the same alpha, palette and mask
            ' handling as the rendered windows.
            Using bitmap = ReadDatasetWindow(ds, 0, 0, ds.RasterXSize, ds.RasterYSize, width, height)
                Dim bitmapData = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.[ReadOnly], PixelFormat.Format32bppPArgb)

                Try
                    Dim bytes(Math.Abs(bitmapData.Stride) * height - 1) As Byte
                    Runtime.InteropServices.Marshal.Copy(bitmapData.Scan0, bytes, 0, bytes.Length)

                    Dim pixels(width * height - 1) As Byte
                    Dim queue As New Queue(Of Integer)()

                    ' Marks a pixel when it is enqueued, so each pixel enters the queue at most
                    ' once and the fill stays linear in the pixel count.
                    Dim visit = Sub(p As Integer)
                                    If pixels(p) = 0 AndAlso BlackPixel(bytes, (p \ width) * bitmapData.Stride + (p Mod width) * 4, tolerance) Then
                                        pixels(p) = 255
                                        queue.Enqueue(p)
                                    End If
                                End Sub

                    ' Seeds the fill from every pixel on all four edges; corners are visited twice
                    ' but the marked check ignores the repeat.
                    For x = 0 To width - 1
                        visit(x)
                        visit((height - 1) * width + x)
                    Next

                    For y = 0 To height - 1
                        visit(y * width)
                        visit(y * width + width - 1)
                    Next

                    ' Breadth-first fill over four-connected neighbours, so diagonal-only contact
                    ' does not join black regions.
                    Do While queue.Count > 0
                        Dim current = queue.Dequeue
                        Dim x = current Mod width
                        Dim y = current \ width

                        If x > 0 Then visit(current - 1)
                        If x + 1 < width Then visit(current + 1)
                        If y > 0 Then visit(current - width)
                        If y + 1 < height Then visit(current + width)
                    Loop

                    border = New BorderMask With {.Width = width, .Height = height, .Pixels = pixels}

                    ' Removes one entry, the first the dictionary enumerates, before adding,
                    ' keeping the cache at four masks.
                    If BorderMasks.Count >= 4 Then BorderMasks.Remove(BorderMasks.Keys.First)
                    BorderMasks(key) = border

                    Return border
                Finally
                    bitmap.UnlockBits(bitmapData)
                End Try
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Off mode never reaches this method; BorderConnectedOnly clears only black pixels inside the
    ''' border mask, and any other mode clears every black pixel.
    ''' </summary>
    Private Shared Sub ApplyBlackTransparency(ByVal bitmap As Bitmap, ByVal ds As Dataset, ByVal path As String, ByVal sx As Integer, ByVal sy As Integer, ByVal sw As Integer, ByVal sh As Integer, ByVal texture As TriangleTextureLayer)
        Dim border = If(texture.BlackTransparency = TextureBlackTransparency.BorderConnectedOnly,
                    GetBorderMask(ds, path, texture.BlackTolerance),
                    Nothing)
        Dim width = bitmap.Width
        Dim height = bitmap.Height
        Dim bitmapData = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadWrite, PixelFormat.Format32bppPArgb)

        Try
            Dim bytes(Math.Abs(bitmapData.Stride) * height - 1) As Byte
            ' Works on a managed copy of the premultiplied buffer and writes it back in one copy
            ' at the end.
            Runtime.InteropServices.Marshal.Copy(bitmapData.Scan0, bytes, 0, bytes.Length)

            For y = 0 To height - 1

                For x = 0 To width - 1
                    Dim offset = y * bitmapData.Stride + x * 4

                    If BlackPixel(bytes, offset, texture.BlackTolerance) Then
                        If border IsNot Nothing Then
                            ' Maps the output pixel centre back to full-raster pixels, then to
                            ' mask cells. Example: sx 1000, sw 2000, width 500, x 0 gives 1002,
                            ' and on a 10000-wide raster with a 2048-wide mask, cell 205.
                            Dim mx = Clamp(CInt(Math.Floor((sx + (x + 0.5) * sw / width) * border.Width / ds.RasterXSize)), 0, border.Width - 1)
                            Dim my = Clamp(CInt(Math.Floor((sy + (y + 0.5) * sh / height) * border.Height / ds.RasterYSize)), 0, border.Height - 1)

                            ' Black pixels not connected to the edge, such as dark areas inside
                            ' the image, are kept.
                            If border.Pixels(my * border.Width + mx) = 0 Then
                                Continue For
                            End If
                        End If

                        ' 黑色像素，設為完全透明
                        bytes(offset) = 0
                        ' All four bytes are zeroed because premultiplied pixels with zero alpha
                        ' must also have zero colour.
                        bytes(offset + 1) = 0
                        bytes(offset + 2) = 0
                        bytes(offset + 3) = 0
                    End If
                Next
            Next

            Runtime.InteropServices.Marshal.Copy(bytes, 0, bitmapData.Scan0, bytes.Length)
        Finally
            ' Unlocks even if the copy fails, so the caller can still dispose the bitmap.
            bitmap.UnlockBits(bitmapData)
        End Try
    End Sub

End Class
