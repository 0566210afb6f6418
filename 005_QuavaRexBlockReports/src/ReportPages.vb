' Pre-renders every page of a ReportDocument as a recorded image sized in points, keeping the
' configured page size in centimetres for display. Each page's stream is registered before
' anything can fail on it, so Dispose can release whatever was created. A failure on any page
' disposes all earlier pages and rethrows.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports PdfSharp.Drawing
Imports PdfSharp.Events

''' <summary>
''' Renders every report page once into an in-memory EMF+ metafile (a bitmap where GDI+ records no
''' metafile). It owns both the metafiles and
''' their backing streams, so after Dispose the Images list is empty.
''' </summary>
Public NotInheritable Class ReportPages
    Implements IDisposable

    Public ReadOnly Images As New List(Of Image)
    Private ReadOnly _streams As New List(Of IO.MemoryStream)
    Private _SizeCm As SizeF
    Public ReadOnly Property SizeCm As SizeF
        Get
            Return _SizeCm
        End Get
    End Property


    Public Sub New(ByVal data As DataTable, ByVal config As ConfiguracionInformeNuevo)
        MyClass.New(New ReportDocument(data, config, True), config)
    End Sub
    Public Sub New(ByVal report As ReportDocument, ByVal config As ConfiguracionInformeNuevo)
        _SizeCm = New SizeF(config.AnchoPagina, config.AltoPagina)
        Try
            ' This 1x1 bitmap's Graphics only supplies the reference device context each Metafile
            ' needs.
            Using probe = New Bitmap(1, 1)
                Using probeGraphics = Graphics.FromImage(probe)
                    For pageIndex = 0 To report.PageCount - 1
                        Dim stream As New IO.MemoryStream()
                        _streams.Add(stream)

                        Dim hdc = probeGraphics.GetHdc()
                        Dim pageImage As Image = Nothing
                        Try
                            pageImage = New Metafile(
                                stream, hdc,
                                New RectangleF(0, 0, report.Width, report.Height),
                                MetafileFrameUnit.Point, EmfType.EmfPlusDual)
                        Finally
                            ' Released at once, since a Graphics is locked while its HDC is held.
                            probeGraphics.ReleaseHdc(hdc)
                        End Try

                        Try
                            ' The recording is completed when this Graphics is disposed, which is
                            ' why the stream length is checked only after these Using blocks.
                            Using cg = Graphics.FromImage(pageImage)
                                Using xg = New ReportGdiGraphics(cg, New XSize(report.Width, report.Height))
                                    report.DrawPage(xg, pageIndex)
                                End Using
                            End Using
                            ' Mono's GDI+ records no metafile (its stream stays empty), so there the
                            ' page is drawn on a 200 dpi bitmap instead.
                            If stream.Length = 0 Then
                                pageImage.Dispose()
                                ' Points converted to 200 dpi pixels: a 595 x 842 pt page becomes
                                ' 1653 x 2339 pixels.
                                Dim pageBitmap As New Bitmap(CInt(report.Width * 200 / 72), CInt(report.Height * 200 / 72))
                                pageImage = pageBitmap
                                pageBitmap.SetResolution(200, 200)
                                Using bg = Graphics.FromImage(pageBitmap), xg = New ReportGdiGraphics(bg, New XSize(report.Width, report.Height))
                                    report.DrawPage(xg, pageIndex)
                                End Using
                            End If
                            Images.Add(pageImage)
                        Catch
                            pageImage.Dispose()
                            Throw
                        End Try
                    Next
                End Using
            End Using
        Catch
            ' Frees the pages and streams already collected before rethrowing, since the caller
            ' never receives the object.
            Dispose()
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pageImage In Images
            pageImage.Dispose()
        Next
        For Each stream In _streams
            stream.Dispose()
        Next
        ' Clearing both lists makes a second Dispose a no-op.
        Images.Clear()
        _streams.Clear()
    End Sub
End Class
