''' <summary>
''' Entry points that build a ReportDocument from a DataTable and configuration and either return
''' PDF or Excel bytes or open a modal preview. ShowReport renders the pages once and hands them,
''' with a save handler, to ReportPreviewWindow. The pages stay alive until the window closes.
''' </summary>
Public NotInheritable Class ReportPreview

    Public Shared Function Pdf(ByVal data As DataTable, ByVal config As ConfiguracionInformeNuevo) As Byte()
        ' Pdf and ShowReport pass True as the third ReportDocument argument, Excel passes False.
        Dim report = New ReportDocument(data, config, True)
        Return report.Pdf()
    End Function

    Public Shared Function Excel(ByVal data As DataTable, ByVal config As ConfiguracionInformeNuevo) As Byte()
        Dim report = New ReportDocument(data, config, False)
        Return ReportWorkbook.Write(report)
    End Function

    Public Shared Sub ShowReport(
                ByVal data As DataTable, ByVal config As ConfiguracionInformeNuevo,
                ByVal owner As IWin32Window)

        Dim report = New ReportDocument(data, config, True)
        Using pages = New ReportPages(report, config)
            Dim handler As Action(Of String, IWin32Window) =
                Sub(format, host)
                    Try
                        ' Maps the format label to an extension: any label starting with Excel
                        ' becomes xlsx, others are lowercased, so a label PDF gives pdf and the
                        ' filter PDF (*.pdf)|*.pdf.
                        Dim extension = If(format.StartsWith("Excel", StringComparison.Ordinal),
                                           "xlsx", format.ToLowerInvariant())
                        Using dialog = New SaveFileDialog With {
                                .Filter = format & " (*." & extension & ")|*." & extension,
                                .DefaultExt = extension,
                                .AddExtension = True,
                                .FileName = "informe." & extension,
                                .OverwritePrompt = True}

                            If dialog.ShowDialog(host) <> DialogResult.OK Then Return

                            Select Case extension
                                Case "pdf"
                                    IO.File.WriteAllBytes(dialog.FileName, report.Pdf())

                                Case "xlsx"
                                    IO.File.WriteAllBytes(dialog.FileName, ReportWorkbook.Write(report))

                                Case "csv"
                                    ' CSV and JSON are written straight from the DataTable, not
                                    ' from the laid-out report.
                                    SalidaInformeNuevo.ExportarCsv(dialog.FileName, data)

                                Case "json"
                                    SalidaInformeNuevo.ExportarJson(dialog.FileName, data)
                            End Select
                        End Using

                    Catch e As Exception
                        ' Errors from the dialog or the export become a warning box owned by the
                        ' host window instead of escaping into the preview.
                        MessageBox.Show(host, ReportError.Message(e), "ReportBLK",
                                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End Sub

            Using window = New ReportPreviewWindow(pages, config, handler)
                window.ShowDialog(owner)
            End Using
        End Using
    End Sub
End Class
