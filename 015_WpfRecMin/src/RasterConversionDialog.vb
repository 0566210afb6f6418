' Lets the user convert one raster image to another format: a combo box lists the output formats
' that RasterConversionOperations offers for the source path, and changing the selection rewrites
' the explanatory notes and shows the quality slider only for JPEG. Save asks for a target file,
' checks every path the conversion would write for existing files, and then runs
' RasterConversionOperations.Convert on the thread pool with a cancellation token and a progress
' reporter. The field _cancellation is the shared busy flag: it is non-null only while a
' conversion runs. During that time the Save, Close and window-closing handlers all change their
' behaviour, and the Finally block clears the flag and restores the controls.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class RasterConversionDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Holds the result of image.Clone(), and this object is what is handed to the background
    ''' conversion.
    ''' </summary>
    Private ReadOnly _image As RasterImageEntity
    Private ReadOnly _formats As New ComboBox() With {.Margin = New Thickness(0, 6, 0, 12)}
    ''' <summary>
    ''' Snapping to ticks of 1 keeps the value whole, so CInt(_quality.Value) reads exactly what the
    ''' label shows.
    ''' </summary>
    Private ReadOnly _quality As New Slider() With {.Minimum = 1, .Maximum = 100, .Value = 90,
                                                     .TickFrequency = 1, .IsSnapToTickEnabled = True,
                                                     .Margin = New Thickness(0, 5, 0, 10)}
    Private ReadOnly _qualityLabel As New TextBlock()
    Private ReadOnly _note As New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                                                    .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                                                      .Margin = New Thickness(0, 8, 0, 8)}
    ''' <summary>
    ''' The range is 0 to 1, so the Progress(Of Double) reports are fractions of the work and 1.0
    ''' means finished.
    ''' </summary>
    Private ReadOnly _progress As New ProgressBar() With {.Height = 12, .Minimum = 0, .Maximum = 1}
    Private ReadOnly _save As New Button() With {.Padding = New Thickness(16, 6, 16, 6),
                                                 .Margin = New Thickness(0, 0, 8, 0), .IsDefault = True}
    Private ReadOnly _close As New Button() With {.Padding = New Thickness(16, 6, 16, 6)}
    ''' <summary>
    ''' Save_Click sets this field before the conversion starts and its Finally block sets it back
    ''' to Nothing, so Nothing means idle.
    ''' </summary>
    Private _cancellation As CancellationTokenSource

    ''' <summary>
    ''' Looks the key up in the "RasterConversion" section and fills in args, as in T("Quality", 90)
    ''' or T("Saved", output).
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("RasterConversion", key, args)
    End Function

    Public Sub New(image As RasterImageEntity)
        _image = image.Clone()
        Title = T("Menu")
        Width = 560
        MinWidth = 400
        SizeToContent = SizeToContent.Height
        ' The window is never capped below 350 pixels, and otherwise fits the work area with 48
        ' pixels to spare; a 1040-pixel work area gives 992. Taller content scrolls in the
        ' ScrollViewer.
        MaxHeight = Math.Max(350, SystemParameters.WorkArea.Height - 48.0)
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim panel As New StackPanel() With {.Margin = New Thickness(18)}
        panel.Children.Add(New TextBlock() With {.Text = Path.GetFileName(image.FilePath), .ToolTip = image.FilePath,
                                                 .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap})
        panel.Children.Add(New TextBlock() With {.Text = T("Format"), .Margin = New Thickness(0, 14, 0, 0)})
        ' The list depends on the source path and may be empty. In that case SelectedIndex = 0
        ' selects nothing and UpdateOptions disables Save.
        _formats.ItemsSource = RasterConversionOperations.Available(image.FilePath)
        panel.Children.Add(_formats)
        panel.Children.Add(_qualityLabel)
        panel.Children.Add(_quality)
        panel.Children.Add(_note)
        panel.Children.Add(_progress)
        panel.Children.Add(_status)

        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal,
                                              .HorizontalAlignment = HorizontalAlignment.Right,
                                              .Margin = New Thickness(0, 12, 0, 0)}
        _save.Content = T("Save")
        _close.Content = T("Close")
        buttons.Children.Add(_save)
        buttons.Children.Add(_close)
        panel.Children.Add(buttons)

        Dim scroll As New ScrollViewer() With {.Content = panel,
                                               .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Me.Content = scroll
        AddHandler _formats.SelectionChanged, Sub() UpdateOptions()
        AddHandler _quality.ValueChanged, Sub() _qualityLabel.Text = T("Quality", CInt(_quality.Value))
        AddHandler _save.Click, AddressOf Save_Click
        ' While a conversion runs, this button only requests cancellation and leaves the window
        ' open. Save_Click's Finally then turns the caption back into Close.
        AddHandler _close.Click, Sub()
                                     If _cancellation IsNot Nothing Then
                                         _cancellation.Cancel()
                                         Return
                                     End If
                                     Close()
                                 End Sub
        ' Closing the window during a conversion is refused and turned into a cancellation, so the
        ' window has to be closed again once the work stops.
        AddHandler Closing, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                 If _cancellation Is Nothing Then Return
                                 _cancellation.Cancel()
                                 e.Cancel = True
                             End Sub
        ' Setting the index raises SelectionChanged only when a first item exists, so the explicit
        ' call also covers an empty list and sets the initial label text.
        _formats.SelectedIndex = 0
        UpdateOptions()
    End Sub

    Private Sub UpdateOptions()
        Dim format = TryCast(_formats.SelectedItem, RasterOutputFormat)
        _save.IsEnabled = format IsNot Nothing
        If format Is Nothing Then
            _note.Text = T("Unavailable")
            Return
        End If
        _qualityLabel.Text = T("Quality", CInt(_quality.Value))
        ' Only the "JPEG" driver uses the quality value, so for other drivers the slider and its
        ' label collapse together.
        _quality.Visibility = If(format.Driver = "JPEG", Visibility.Visible, Visibility.Collapsed)
        _qualityLabel.Visibility = _quality.Visibility
        ' The first note depends on the driver (TiffNote, JpegNote, otherwise LosslessNote) and is
        ' always followed by the georeference note. Scaling and missing-georeference lines are
        ' appended after it when they apply.
        _note.Text = T(If(format.Driver = "GTiff", "TiffNote", If(format.Driver = "JPEG", "JpegNote", "LosslessNote"))) &
                     vbCrLf & T("GeoreferenceNote")
        If RasterConversionOperations.NeedsByteScaling(_image.FilePath, format) Then _note.Text &= vbCrLf & T("ScaleNote")
        If Not _image.IsGeoreferenced Then _note.Text &= vbCrLf & T("NoGeoreferenceNote")
    End Sub

    Private Async Sub Save_Click(sender As Object, e As RoutedEventArgs)
        Dim format = TryCast(_formats.SelectedItem, RasterOutputFormat)
        ' A click is ignored while a conversion is already running.
        If format Is Nothing OrElse _cancellation IsNot Nothing Then Return
        ' OverwritePrompt is off because the code checks the existing files itself. The suggested
        ' name joins the source name with the first word of the format name: "dem.tif" with "PNG
        ' image" and ".png" gives "dem_PNG.png".
        Dim dialog As New Microsoft.Win32.SaveFileDialog() With {.Title = Title, .Filter = format.Name & "|*" & format.Extension,
            .DefaultExt = format.Extension, .AddExtension = True, .OverwritePrompt = False,
            .FileName = Path.GetFileNameWithoutExtension(_image.FilePath) & "_" & format.Name.Split(" "c)(0) & format.Extension}
        If Not dialog.ShowDialog(Me) Then Return
        ' The chosen name is given the format's extension even if the user typed a different one.
        Dim output = Path.ChangeExtension(dialog.FileName, format.Extension)
        ' One conversion may write several files, so finding any one of them already present
        ' triggers the question. The answer is passed to Convert as overwrite.
        Dim overwrite = RasterConversionOperations.OutputPaths(output).Any(Function(p) File.Exists(p))
        If overwrite AndAlso MessageBox.Show(Me, T("Overwrite"), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        _cancellation = New CancellationTokenSource()
        ' The token and the quality are read on the UI thread, so the background lambda never
        ' touches the slider.
        Dim token = _cancellation.Token, quality = CInt(_quality.Value)
        _formats.IsEnabled = False
        _quality.IsEnabled = False
        _save.IsEnabled = False
        _close.Content = T("Cancel")
        _status.Text = T("Working")
        _progress.Value = 0.0
        ' The Progress object is created on the UI thread, so its callback updates the bar on that
        ' thread.
        Dim progress As New Progress(Of Double)(Sub(value) _progress.Value = value)
        Try
            Await Task.Run(Sub() RasterConversionOperations.Convert(_image, output, format, quality, overwrite, token, progress))
            _progress.Value = 1.0
            _status.Text = T("Saved", output)
        Catch ex As OperationCanceledException
            _status.Text = T("Cancelled")
            _progress.Value = 0.0
        Catch ex As Exception
            ' Exception messages equal to one of these keys are shown localized; any other message
            ' is shown as is.
            Dim known() As String = {"SourceDestination", "UnsupportedFormat", "OutputExists", "NoGeoreference"}
            _status.Text = T("Error", If(known.Contains(ex.Message), T(ex.Message), ex.Message))
        Finally
            ' This reset runs after success, cancellation and failure alike, which re-enables Save
            ' and lets Close and Closing behave normally again.
            _cancellation.Dispose()
            _cancellation = Nothing
            _formats.IsEnabled = True
            _quality.IsEnabled = True
            _save.IsEnabled = True
            _close.Content = T("Close")
        End Try
    End Sub
End Class
