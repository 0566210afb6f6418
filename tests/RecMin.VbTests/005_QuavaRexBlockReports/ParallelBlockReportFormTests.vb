Imports System.Data
Imports System.Windows.Forms
Imports QuavaRex.BlockReports
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Licensing

Public Class ParallelBlockReportFormTests

    ''' <summary>The block table as the program hands it over: its schema and a reader of the fields asked for.</summary>
    Private Shared Function Source(requested As List(Of String()), gate As Task) As ReportBlockSource
        Dim blocks = BlockReportData.Blocks()
        Return New ReportBlockSource With {.Name = "Blocks", .Origin = "Mina Norte", .Count = blocks.Rows.Count, .Schema = blocks.Clone(),
            .VolumeField = "VOL", .WeightField = "TONS", .FactorField = "F", .GradeFields = {"AU", "CU"}, .GroupField = "LITO",
            .Read = Async Function(fields, cancel)
                        requested.Add(fields)
                        Await gate
                        Return blocks.DefaultView.ToTable(False, fields)
                    End Function}
    End Function

    ''' <summary>
    ''' Opens the form on this thread with the WinForms synchronization context, as the program does,
    ''' so that its awaits come back through the message loop that <paramref name="test"/> pumps.
    ''' </summary>
    Private Shared Sub WithForm(requested As List(Of String()), test As Action(Of ParallelBlockReportForm), Optional gate As Task = Nothing)
        Dim previous = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            Using form As New ParallelBlockReportForm(Source(requested, If(gate, Task.CompletedTask)), "en-US", Function() Nothing)
                form.Show()
                test(form)
                form.Close()
            End Using
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(previous)
        End Try
    End Sub

    Private Shared Sub Pump(done As Func(Of Boolean))
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        While Not done() AndAlso DateTime.UtcNow < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    <Fact>
    Public Sub GenerateComputesTheReportFromTheSourceAndPreviewsIt()
        Dim requested As New List(Of String())
        WithForm(requested,
            Sub(form)
                Dim previewPages = -1
                ' The preview opens modally: a timer of its loop notes its pages and closes it.
                Using closer As New Timer With {.Interval = 100}
                    AddHandler closer.Tick, Sub()
                                                For Each preview In Application.OpenForms.OfType(Of ReportPreviewWindow)().ToArray()
                                                    previewPages = preview.Canvas.PageCount
                                                    preview.Close()
                                                Next
                                            End Sub
                    closer.Start()
                    DirectCast(form.AcceptButton, Button).PerformClick()
                    Pump(Function() previewPages >= 0 AndAlso form.Enabled)
                End Using

                Assert.Equal(1, previewPages)
                ' Grouped by the source's lithology field, its two grades weighted by tonnes times factor.
                Assert.Equal({"LITO", "AU", "CU", "TONS", "F", "VOL"}, requested.Single())
                Dim rows = form.LastResult.Rows.Cast(Of DataRow)().ToArray()
                Assert.Equal({"OX", "SU", ""}, rows.Select(Function(r) Convert.ToString(r("C0"))))
                Assert.Equal({2.5D, 2D, 2.285714D}, rows.Select(Function(r) Math.Round(CDec(r("C1")), 6)))
                Assert.Equal({400D, 300D, 700D}, rows.Select(Function(r) CDec(r("Peso"))))
                Assert.Equal({160D, 120D, 280D}, rows.Select(Function(r) CDec(r("Volumen"))))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingDuringARunCancelsOnlyThatRun()
        Dim gate As New TaskCompletionSource(Of Boolean)
        WithForm(New List(Of String()),
            Sub(form)
                ' The close is refused while the block table is being read, and cancels that run:
                ' no preview opens (a timer closes any that does, so the test cannot hang).
                Dim previews = 0
                Using closer As New Timer With {.Interval = 100}
                    AddHandler closer.Tick, Sub()
                                                For Each preview In Application.OpenForms.OfType(Of ReportPreviewWindow)().ToArray()
                                                    previews += 1
                                                    preview.Close()
                                                Next
                                            End Sub
                    closer.Start()
                    DirectCast(form.AcceptButton, Button).PerformClick()
                    ' Windows raises FormClosing when the disabled form is closed; Mono drops that close.
                    form.Enabled = True
                    form.Close()
                    gate.SetResult(True)
                    Pump(Function() Not form.UseWaitCursor)
                End Using
                Assert.True(form.Visible)
                Assert.Equal(0, previews)

                Dim run = form.CalculateAsync()
                Pump(Function() run.IsCompleted)
                Assert.Equal(TaskStatus.RanToCompletion, run.Status)
                Assert.Equal(3, form.LastResult.Rows.Count)
            End Sub, gate.Task)
    End Sub

    <Fact>
    Public Sub SendingToTheApiStaysBehindTheLicenceCheck()
        WithForm(New List(Of String()),
            Sub(form)
                Dim run = form.CalculateAsync()
                Pump(Function() run.IsCompleted)
                Assert.True(run.Status = TaskStatus.RanToCompletion)
                Assert.False(form.Controls.Find("apiMenu", True).Single().Enabled)
            End Sub)
        ' A listed customer whose licence the server never confirmed is refused too.
        Dim unconfirmed As New LicenseInformation With {.CustomerName = "Jane Doe", .Status = LicenseStatus.Active, .AssignedToEquipment = True}
        For Each license In {Nothing, unconfirmed}
            Using session As New BlockReportApiSession(Function() license)
                Dim refused = Assert.Throws(Of UnauthorizedAccessException)(Function() New ReportExchangeForm(BlockReportData.Blocks(), BlockReportData.Configuration(), session, 0))
                Assert.Equal("ReportCompanyDenied", refused.Message)
            End Using
        Next
    End Sub
End Class
