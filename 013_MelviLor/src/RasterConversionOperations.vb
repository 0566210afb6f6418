' Converts a raster to JPEG, PNG, GeoTIFF or JPEG 2000 through an in-memory VRT copy of the
' source, which may carry the entity's own geotransform. The file is written by gdal_translate
' into a private staging folder beside the output. The geotransform and projection are then
' restored on the result, and non-TIFF formats also get world and .prj side files. Only after that
' are existing files at every name OutputPaths lists moved into a backup folder, and the staged
' files moved into place. If installing fails, the new files are removed and the old ones put
' back. Available and NeedsByteScaling feed the checks and options that Convert applies.
Imports System.Globalization
Imports System.Text.Json
Imports OSGeo.GDAL
Imports GarmeRen

Partial Public NotInheritable Class RasterConversionOperations
    ''' <summary>
    ''' This list is the full set of formats offered; Available narrows it to the drivers present in
    ''' the loaded GDAL build.
    ''' </summary>
    Private Shared ReadOnly Formats() As RasterOutputFormat = New RasterOutputFormat() {
        New RasterOutputFormat With {
            .Driver = "JPEG",
            .Extension = ".jpg",
            .Name = "JPG"
        },
        New RasterOutputFormat With {
            .Driver = "PNG",
            .Extension = ".png",
            .Name = "PNG"
        },
        New RasterOutputFormat With {
            .Driver = "GTiff",
            .Extension = ".tif",
            .Name = "GeoTIFF"
        },
        New RasterOutputFormat With {
            .Driver = "JP2OpenJPEG",
            .Extension = ".jp2",
            .Name = "JPEG 2000 (OpenJPEG)"
        }
    }

    ''' <summary>The output formats whose driver is at hand, for a raster that opens; none otherwise.</summary>
    Public Shared Function Available(path As String) As RasterOutputFormat()
        ' The source is opened only to prove GDAL can read it; it is closed again before the
        ' driver check.
        Gdal.AllRegister()
        Using source = Gdal.Open(path, Access.GA_ReadOnly)
            If source Is Nothing Then Return Array.Empty(Of RasterOutputFormat)()
        End Using
        Return Formats.Where(Function(f) Gdal.GetDriverByName(f.Driver) IsNot Nothing).ToArray()
    End Function

    Public Shared Function NeedsByteScaling(path As String, format As RasterOutputFormat) As Boolean
        ' GeoTIFF keeps any data type, so it never needs scaling.
        If format.Driver = "GTiff" Then Return False
        Using source = Gdal.Open(path, Access.GA_ReadOnly)
            For level = 1 To source.RasterCount
                Using band = source.GetRasterBand(level)
                    ' PNG and JPEG 2000 accept Byte and UInt16 bands, while JPEG accepts only
                    ' Byte. An Int16 band therefore needs scaling for all three, and a UInt16 band
                    ' only for JPEG.
                    If band.DataType <> DataType.GDT_Byte AndAlso (format.Driver = "JPEG" OrElse band.DataType <> DataType.GDT_UInt16) Then Return True
                End Using
            Next
        End Using
        Return False
    End Function

    Public Shared Function OutputPaths(path As String) As String()
        Dim extension = IO.Path.GetExtension(path).ToLowerInvariant()
        ' The world file suffix follows the output's extension in any case: "out.PNG" gives
        ' ".pgw", and anything not listed, such as ".tif", gives ".tfw".
        Dim world = If(extension = ".jpg" OrElse extension = ".jpeg", ".jgw", If(extension = ".png", ".pgw", If(extension = ".jp2", ".j2w", ".tfw")))
        ' These eight names are every file a conversion may create or replace. For "out.tif" the
        ' fifth is "out.tifw".
        Return {path, path & ".aux.xml", IO.Path.ChangeExtension(path, ".wld"), IO.Path.ChangeExtension(path, world), path & "w", IO.Path.ChangeExtension(path, ".prj"), path & ".ovr", path & ".msk"}
    End Function

    Public Shared Sub Convert(image As RasterImageEntity, outputPath As String, format As RasterOutputFormat, quality As Integer, overwrite As Boolean, cancellation As Threading.CancellationToken, Optional progress As IProgress(Of Double) = Nothing)
        cancellation.ThrowIfCancellationRequested()
        outputPath = IO.Path.GetFullPath(outputPath)
        Dim source = IO.Path.GetFullPath(image.FilePath)
        ' AndAlso binds tighter than OrElse, so two cases are refused. One is the same full path.
        ' The other is the same folder with the same base name, whose side files such as .prj and
        ' .wld would collide with the source's.
        If String.Equals(source, outputPath, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(IO.Path.GetDirectoryName(source), IO.Path.GetDirectoryName(outputPath), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(IO.Path.GetFileNameWithoutExtension(source), IO.Path.GetFileNameWithoutExtension(outputPath), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("SourceDestination")
        If Not Available(source).Any(Function(f) f.Driver = format.Driver) Then Throw New ArgumentException("UnsupportedFormat")
        If quality < 1 OrElse quality > 100 Then Throw New ArgumentException("InvalidQuality")
        Dim outputs = OutputPaths(outputPath)
        If Not overwrite AndAlso outputs.Any(Function(p) IO.File.Exists(p)) Then Throw New IO.IOException("OutputExists")
        ' Staging in the output's own folder keeps the final File.Move calls on one volume. The
        ' GUID keeps concurrent conversions apart.
        Dim workDirectory = IO.Path.Combine(IO.Path.GetDirectoryName(outputPath), ".recmin-raster-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(workDirectory)
        Dim temporary = IO.Path.Combine(workDirectory, IO.Path.GetFileName(outputPath))
        Dim backupDirectory = IO.Path.Combine(workDirectory, ".backup")
        Dim keepTemporary = False
        Try
            Using dataset = Gdal.Open(source, Access.GA_ReadOnly)
                Using driver = Gdal.GetDriverByName("VRT")
                    ' A VRT copy with an empty name exists only in memory, so the geotransform set
                    ' on it never touches the source file.
                    Using copy = driver.CreateCopy("", dataset, 0, Nothing, Nothing, Nothing)
                        If image.IsGeoreferenced Then
                            Dim transform = RasterContourOperations.Transform(image)
                            ' A non-finite term, or a zero determinant such as a zero pixel width,
                            ' cannot define a pixel grid.
                            If transform.Any(Function(v) Not IsFinite(v)) OrElse transform(1) * transform(5) - transform(2) * transform(4) = 0 Then
                                Throw New ArgumentException("NoGeoreference")
                            End If
                            If copy.SetGeoTransform(transform) <> CPLErr.CE_None Then Throw New IO.IOException(Gdal.GetLastErrorMsg())
                        End If
                        Dim options As New List(Of String) From {"-of", format.Driver}
                        If format.Driver = "GTiff" Then options.AddRange({"-co", "COMPRESS=LZW", "-co", "BIGTIFF=IF_SAFER"})
                        ' JPEG has no alpha channel, so no mask band is requested here.
                        If format.Driver = "JPEG" Then options.AddRange({"-co", "QUALITY=" & quality.ToString(CultureInfo.InvariantCulture), "-mask", "none"})
                        If format.Driver = "PNG" Then options.AddRange({"-co", "ZLEVEL=6"})
                        ' REVERSIBLE=YES selects lossless JPEG 2000; the user's quality value is
                        ' not used for this format.
                        If format.Driver = "JP2OpenJPEG" Then options.AddRange({"-co", "REVERSIBLE=YES", "-co", "QUALITY=100"})
                        If format.Driver <> "GTiff" Then
                            Using band = copy.GetRasterBand(1)
                                ' PNG stores palettes natively; JPEG and JPEG 2000 get the colour
                                ' table expanded into three RGB bands.
                                If band.GetRasterColorInterpretation() = ColorInterp.GCI_PaletteIndex AndAlso format.Driver <> "PNG" Then
                                    options.AddRange({"-expand", "rgb"})
                                ElseIf format.Driver = "JPEG" AndAlso (copy.RasterCount = 2 OrElse copy.RasterCount = 4) Then
                                    ' JPEG takes one or three bands. A 2-band source keeps band 1
                                    ' and a 4-band source keeps bands 1 to 3, dropping the last
                                    ' band.
                                    For level = 1 To If(copy.RasterCount = 2, 1, 3)
                                        options.AddRange({"-b", level.ToString(CultureInfo.InvariantCulture)})
                                    Next
                                End If
                            End Using
                            ' "-scale" without values stretches each band from its minimum and
                            ' maximum to 0–255.
                            If NeedsByteScaling(source, format) Then options.AddRange({"-ot", "Byte", "-scale"})
                        End If
                        Dim callback As New Gdal.GDALProgressFuncDelegate(
                            Function(value, message, data)
                                ' Returning 0 tells GDAL to abort the translate; any non-zero
                                ' value lets it continue.
                                If cancellation.IsCancellationRequested Then Return 0
                                progress?.Report(value)
                                Return 1
                            End Function)
                        Using translateOptions = New GDALTranslateOptions(options.ToArray())
                            Using output = Gdal.wrapper_GDALTranslate(temporary, copy, translateOptions, callback, Nothing)
                                ' This keeps the delegate reachable until the native call has
                                ' returned, so the collector cannot reclaim it while GDAL may
                                ' still invoke it.
                                GC.KeepAlive(callback)
                                ' An aborted translate may return a dataset or Nothing. Checking
                                ' cancellation first reports it as a cancel rather than as an I/O
                                ' error.
                                cancellation.ThrowIfCancellationRequested()
                                If output Is Nothing Then Throw New IO.IOException(Gdal.GetLastErrorMsg())
                            End Using
                        End Using
                        Dim transformValues As Double() = Nothing
                        If image.IsGeoreferenced Then
                            transformValues = RasterContourOperations.Transform(image)
                        Else
                            ' With no entity transform, the source's own geotransform is read from
                            ' the VRT copy's JSON report. The flags skip metadata, colour table,
                            ' attribute table and file list, which are not needed. A raster GDAL
                            ' reports without one leaves transformValues as Nothing, and no world
                            ' file is written.
                            Using infoOptions = New GDALInfoOptions({"-json", "-nomd", "-noct", "-norat", "-nofl"})
                                Using json = JsonDocument.Parse(Gdal.GDALInfo(copy, infoOptions))
                                    Dim geoTransform As JsonElement
                                    With json.RootElement
                                        If .TryGetProperty("geoTransform", geoTransform) Then transformValues = geoTransform.EnumerateArray().Select(Function(v) v.GetDouble()).ToArray()
                                    End With
                                End Using
                            End Using
                        End If
                        Dim projection = copy.GetProjectionRef()
                        ' Only GeoTIFF is opened for update, so its transform and projection go
                        ' into the file itself. For the other formats GDAL may keep them in the
                        ' .aux.xml side file, one of the names OutputPaths covers.
                        Using output = Gdal.Open(temporary, If(format.Driver = "GTiff", Access.GA_Update, Access.GA_ReadOnly))
                            If transformValues IsNot Nothing Then
                                If transformValues.Any(Function(v) Not IsFinite(v)) OrElse transformValues(1) * transformValues(5) - transformValues(2) * transformValues(4) = 0 Then
                                    Throw New ArgumentException("NoGeoreference")
                                End If
                                If output.SetGeoTransform(transformValues) <> CPLErr.CE_None Then Throw New IO.IOException(Gdal.GetLastErrorMsg())
                                If format.Driver <> "GTiff" Then
                                    ' World files list A, D, B, E, then the centre of the top-left
                                    ' pixel rather than its corner. t = (1000, 2, 0, 5000, 0, -2)
                                    ' gives 2, 0, 0, -2, 1001, 4999.
                                    Dim world = {
                                        transformValues(1), transformValues(4),
                                        transformValues(2), transformValues(5),
                                        transformValues(0) + (transformValues(1) + transformValues(2)) / 2,
                                        transformValues(3) + (transformValues(4) + transformValues(5)) / 2
                                    }
                                    ' Round-trip "R" formatting with the invariant culture keeps
                                    ' full precision and a dot decimal separator.
                                    IO.File.WriteAllLines(IO.Path.ChangeExtension(temporary, If(format.Driver = "JPEG", ".jgw", If(format.Driver = "PNG", ".pgw", ".j2w"))), world.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
                                End If
                            End If
                            If Not String.IsNullOrWhiteSpace(projection) Then
                                If output.SetProjection(projection) <> CPLErr.CE_None Then Throw New IO.IOException(Gdal.GetLastErrorMsg())
                                If format.Driver <> "GTiff" Then IO.File.WriteAllText(IO.Path.ChangeExtension(temporary, ".prj"), projection)
                            End If
                        End Using
                    End Using
                End Using
            End Using
            ' A cancel during the side-file writes stops here, before any existing output is
            ' touched.
            cancellation.ThrowIfCancellationRequested()

            Dim backups As New List(Of (Original As String, Backup As String))
            Dim installed As New List(Of String)
            Try
                For Each path In outputs
                    If IO.File.Exists(path) Then
                        ' This check is repeated because a file may have appeared since the
                        ' earlier one.
                        If Not overwrite Then Throw New IO.IOException("OutputExists")
                        IO.Directory.CreateDirectory(backupDirectory)
                        Dim backup = IO.Path.Combine(backupDirectory, IO.Path.GetFileName(path))
                        IO.File.Move(path, backup)
                        backups.Add((path, backup))
                    End If
                Next
                ' GetFiles is not recursive, so the .backup folder stays behind while every staged
                ' file moves next to outputPath.
                For Each path In IO.Directory.GetFiles(workDirectory)
                    Dim destination = IO.Path.Combine(IO.Path.GetDirectoryName(outputPath), IO.Path.GetFileName(path))
                    IO.File.Move(path, destination)
                    installed.Add(destination)
                Next
                keepTemporary = True
            Catch
                ' Rollback runs in reverse order of the work: new files are deleted first, so the
                ' backups can move back to their original names.
                For Each path In installed
                    IO.File.Delete(path)
                Next
                For Each backup In backups
                    IO.File.Move(backup.Backup, backup.Original)
                Next
                Throw
            End Try
        Catch exception As Exception When cancellation.IsCancellationRequested
            Throw New OperationCanceledException("Raster conversion cancelled", exception, cancellation)
        Finally
            ' The staging folder is removed on success or when no backups are left in it. After a
            ' failed rollback it is kept, so the moved originals are not lost.
            If keepTemporary OrElse Not IO.Directory.Exists(backupDirectory) OrElse IO.Directory.GetFiles(backupDirectory).Length = 0 Then IO.Directory.Delete(workDirectory, True)
        End Try
    End Sub
End Class
