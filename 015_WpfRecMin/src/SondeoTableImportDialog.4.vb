Option Strict On

Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports GalvaRo.Boreholes

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Lets a window handle serve as the owner for Windows Forms calls.
    ''' </summary>
    Private Class DatabaseOwner
        Implements System.Windows.Forms.IWin32Window

        Private ReadOnly value As IntPtr

        Public Sub New(windowHandle As IntPtr)
            value = windowHandle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return value
            End Get
        End Property

    End Class

    Public Class IssuePreviewRow

        Public Property Issue As SondeoImportIssue
        Public Property Kind As String
        Public Property Row As Integer
        Public Property RelatedRow As Integer?
        Public Property Hole As String
        Public Property Severity As String
        Public Property Problem As String
        Public Property RepairVisibility As Visibility

    End Class

    Public Class AssayPreviewRow

        Public Property Hole As String
        Public Property From As Double
        Public Property [To] As Double
        Public Property Values As Object()

    End Class

    Private Class SourceInput
        Public ReadOnly Path As New TextBox
        Public ReadOnly Separator As New ComboBox
        Public ReadOnly Header As New CheckBox
    End Class

    Public Class OptionItem
        Public Property Value As Object
        Public Property Label As String
    End Class

    Private Function IssuePreview(issue As SondeoImportIssue) As IssuePreviewRow
        Dim sourceFile = _files.FirstOrDefault(Function(file) file.Kind = issue.File)
        ' Repair is offered only when a file of the issue's kind is loaded and a repair can be
        ' read for that issue.
        Dim canRepair = sourceFile IsNot Nothing AndAlso SondeoIntervalRepair.Read(sourceFile, issue) IsNot Nothing
        Return New IssuePreviewRow With {
            .Issue = issue,
            .Kind = T(issue.File.ToString),
            .Row = issue.Row,
            .RelatedRow = If(issue.RelatedRow > 0, issue.RelatedRow, CType(Nothing, Integer?)),
            .Hole = issue.Hole,
            .Severity = T(If(issue.Warning, "Warning", "Error")),
            .Problem = $"{ErrorText(issue.Code)}{If(issue.Detail.Length = 0, "", ": " & issue.Detail)}",
            .RepairVisibility = If(canRepair, Visibility.Visible, Visibility.Collapsed)
        }
    End Function

    Private Sub PreviousTab()
        _tabs.SelectedIndex = Math.Max(0, _tabs.SelectedIndex - 1)
    End Sub

    Private Sub CancelOrClose()
        ' With no work running, this closes the dialog; otherwise it only requests
        ' cancellation.
        If _cancelSource Is Nothing Then
            Close()
            Return
        End If
        _cancelSource.Cancel()
    End Sub

    Private Async Function LoadSources() As Task
        ' Separator index 0 means no separator is passed; higher indexes map to the array at
        ' index - 1, so index 2 gives ';'.
        Dim input = _sources.Where(Function(p) Not String.IsNullOrWhiteSpace(p.Value.Path.Text)).Select(
            Function(p) (
                p.Key,
                p.Value.Path.Text.Trim,
                If(p.Value.Separator.SelectedIndex > 0, New Char?((New Char() {","c, ";"c, ControlChars.Tab, "|"c, " "c})(p.Value.Separator.SelectedIndex - 1)), CType(Nothing, Char?)),
                p.Value.Header.IsChecked)).ToArray
        ' Without the database destination, both a collars and an assays file are required;
        ' with it, any single file is enough.
        If Not _databaseDestination.IsChecked AndAlso
            Not (input.Any(Function(r) r.Item1 = SondeoImportKind.Collar) AndAlso
            input.Any(Function(r) r.Item1 = SondeoImportKind.Assays)) Then
            Throw New ArgumentException("RequiredFiles")
        End If
        ' An empty list is always rejected, even with the database destination.
        If input.Length = 0 Then
            Throw New ArgumentException("RequiredFiles")
        End If
        Dim cancel = BeginWork()
        _status.Text = T("Reading")
        Try
            Dim files = Await Task.Run(Function() SondeoTableReader.ReadInput(input, Nothing, cancel.Token), cancel.Token)
            ' Cancellation that arrives after reading has finished still stops the results
            ' from reaching the UI.
            cancel.Token.ThrowIfCancellationRequested()
            _updating = True
            _files = files
            BuildMappingTabs()
            UpdateValueSummary(SondeoAssayImport.Inspect(files, CancellationToken.None))
            If String.IsNullOrWhiteSpace(_name.Text) Then
                Dim source = input.FirstOrDefault(Function(r) r.Item1 = SondeoImportKind.Collar)
                ' With no collars file, FirstOrDefault returns a default tuple whose path is
                ' empty, so the first listed file names the import instead.
                If String.IsNullOrWhiteSpace(source.Item2) Then source = input(0)
                ' For example, "C:\data\collars.csv" gives "collars".
                _name.Text = Path.GetFileNameWithoutExtension(source.Item2)
            End If
            ' The mapping tab becomes available only after a successful read.
            CType(_tabs.Items(1), TabItem).IsEnabled = True
            _tabs.SelectedIndex = 1
            _status.Text = T("ReviewMapping")
        Finally
            ' Runs on success, failure or cancellation, so the flag is always cleared and the
            ' work always ended.
            _updating = False
            EndWork(cancel)
        End Try
    End Function

    Private Sub UpdateProgress(value As Integer)
        _progress.IsIndeterminate = False
        _progress.Value = value
    End Sub

End Class
