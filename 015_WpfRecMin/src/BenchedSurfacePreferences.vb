' Keeps benched-surface preferences in one JSON file: the last-used parameters, a triangle colour,
' named parameter templates and named slope rosettes. The constructor loads and validates the
' whole file and throws InvalidDataException on any bad entry rather than keeping part of it.
' Getters return sorted deep copies, so callers never hold stored objects. Every change first
' copies the current data through a JSON round trip, edits the copy, writes it to a temporary file
' and moves that file over the target, and only then replaces the in-memory data. A small dialog
' gathers template names under the same 80-character trimmed rule.
Imports System.Text.Json
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GalvaRo.Earthworks.BenchedSurface

Public Class BenchedSurfaceTemplate
    Public Property Name As String
    Public Property Parameters As BenchedSurfaceParameters
End Class

Public Class BenchedSurfacePreferencesData
    Public Property LastParameters As BenchedSurfaceParameters
    ''' <summary>
    ''' Default colour, used until a saved colour replaces it, including when no file exists yet.
    ''' </summary>
    Public Property LastTriangleColorArgb As Integer = -3624832
    Public Property Templates As New List(Of BenchedSurfaceTemplate)
    Public Property Rosettes As New List(Of SlopeRosette)
End Class

Public NotInheritable Class BenchedSurfacePreferences
    Private ReadOnly _path As String
    Private _data As New BenchedSurfacePreferencesData
    ''' <summary>
    ''' The same options serve loading, saving and every round-trip copy, so read-only properties
    ''' are skipped everywhere alike.
    ''' </summary>
    Private Shared ReadOnly Options As New JsonSerializerOptions With {
        .WriteIndented = True,
        .IgnoreReadOnlyProperties = True}
    ''' <summary>
    ''' A missing file leaves empty defaults. A null Templates list is fatal, but a null Rosettes
    ''' list becomes an empty one. LastParameters may be null, meaning nothing has been saved yet.
    ''' </summary>
    Public Sub New(Optional path As String = Nothing)
        _path = If(path, System.IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "BenchedSurfacePreferences.json"))
        If Not File.Exists(_path) Then Return

        _data = JsonSerializer.Deserialize(Of BenchedSurfacePreferencesData)(File.ReadAllText(_path), Options)
        If _data Is Nothing OrElse _data.Templates Is Nothing Then Throw New InvalidDataException()
        _data.LastParameters?.Validate()
        ' Names must be unique ignoring case, so a file holding both "Bench" and "bench" fails
        ' when the second Add returns False.
        Dim templateNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each t In _data.Templates
            If t Is Nothing OrElse String.IsNullOrWhiteSpace(t.Name) OrElse
                t.Name.Length > 80 OrElse Not templateNames.Add(t.Name) OrElse t.Parameters Is Nothing Then
                Throw New InvalidDataException()
            End If
            t.Parameters.Validate()
        Next
        If _data.Rosettes Is Nothing Then
            _data.Rosettes = New List(Of SlopeRosette)
        End If
        ' The set is reused, so template names and rosette names are checked for duplicates
        ' separately, and one name may appear in both lists.
        templateNames.Clear()
        For Each r In _data.Rosettes
            If r Is Nothing OrElse String.IsNullOrWhiteSpace(r.Name) OrElse r.Name.Length > 80 OrElse Not templateNames.Add(r.Name) Then Throw New InvalidDataException()
            r.Validate(Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Validates, then deep-copies through JSON. The copy always starts at vertex 0 with cyclic
    ''' traversal, whatever the source had. The colour is assigned explicitly so that it matches the
    ''' source after the round trip.
    ''' </summary>
    Public Shared Function Copy(parameters As BenchedSurfaceParameters) As BenchedSurfaceParameters
        parameters.Validate()
        Dim copied = JsonSerializer.Deserialize(Of BenchedSurfaceParameters)(JsonSerializer.Serialize(parameters, Options), Options)
        copied.StartVertexIndex = 0
        copied.TraversalDirection = TraversalDirection.Cyclic
        copied.TriangleColorArgb = parameters.TriangleColorArgb
        Return copied
    End Function
    ''' <summary>
    ''' Returns Nothing until SaveLast has run. The colour comes from LastTriangleColorArgb, so a
    ''' later SaveTriangleColor overrides the colour saved with the parameters.
    ''' </summary>
    Public Function GetLastParameters() As BenchedSurfaceParameters
        If _data.LastParameters Is Nothing Then Return Nothing
        Dim p = Copy(_data.LastParameters)
        p.TriangleColorArgb = _data.LastTriangleColorArgb
        Return p
    End Function

    Public Function GetTriangleColor() As Integer
        Return _data.LastTriangleColorArgb
    End Function


    ''' <summary>
    ''' Sorted by current culture ignoring case. The entries are clones, so editing them changes
    ''' nothing until SaveRosette is called.
    ''' </summary>
    Public Function GetRosettes() As List(Of SlopeRosette)
        Return _data.Rosettes.
            OrderBy(Function(r) r.Name, StringComparer.CurrentCultureIgnoreCase).
            Select(Function(r) r.Clone()).
            ToList()
    End Function

    ''' <summary>
    ''' The name is validated, then trimmed and checked again, so a name of only spaces becomes
    ''' empty and throws. The origin is stored as 0,0, and any rosette with the same name ignoring
    ''' case is replaced.
    ''' </summary>
    Public Sub SaveRosette(rosette As SlopeRosette)
        rosette.Validate(Nothing)
        Dim stored = rosette.Clone()
        stored.Name = stored.Name.Trim()
        If stored.Name.Length = 0 OrElse stored.Name.Length > 80 Then Throw New ArgumentException("Rosette.NameRequired")
        stored.OriginX = 0
        stored.OriginY = 0
        Dim d = CloneData()
        d.Rosettes.RemoveAll(Function(r) String.Equals(r.Name, stored.Name, StringComparison.OrdinalIgnoreCase))
        d.Rosettes.Add(stored)
        Save(d)
    End Sub

    ''' <summary>
    ''' A name that is not present removes nothing, but the file is still rewritten.
    ''' </summary>
    Public Sub DeleteRosette(name As String)
        Dim d = CloneData()
        d.Rosettes.RemoveAll(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        Save(d)
    End Sub

    Public Sub SaveTriangleColor(colorArgb As Integer)
        Dim d = CloneData()
        d.LastTriangleColorArgb = colorArgb
        Save(d)
    End Sub

    ''' <summary>
    ''' Each template's parameters pass through Copy, so they come back with start vertex 0 and
    ''' cyclic traversal.
    ''' </summary>
    Public Function GetTemplates() As List(Of BenchedSurfaceTemplate)
        Return _data.Templates.
            OrderBy(Function(t) t.Name, StringComparer.CurrentCultureIgnoreCase).
            Select(Function(t) New BenchedSurfaceTemplate With {.Name = t.Name, .Parameters = Copy(t.Parameters)}).
            ToList()
    End Function

    ''' <summary>
    ''' Stores the colour separately as well, keeping GetTriangleColor in step with the last
    ''' parameters.
    ''' </summary>
    Public Sub SaveLast(parameters As BenchedSurfaceParameters)
        Dim d = CloneData()
        d.LastParameters = Copy(parameters)
        d.LastTriangleColorArgb = parameters.TriangleColorArgb
        Save(d)
    End Sub

    ''' <summary>
    ''' The name is trimmed before the length and duplicate checks. For example, " Road " replaces a
    ''' stored "road".
    ''' </summary>
    Public Sub SaveTemplate(name As String, parameters As BenchedSurfaceParameters)
        name = name.Trim()
        If name.Length = 0 OrElse name.Length > 80 Then Throw New ArgumentException("name")
        Dim d = CloneData()
        d.Templates.RemoveAll(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        d.Templates.Add(New BenchedSurfaceTemplate With {.Name = name, .Parameters = Copy(parameters)})
        Save(d)
    End Sub

    Public Sub DeleteTemplate(name As String)
        Dim d = CloneData()
        d.Templates.RemoveAll(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        Save(d)
    End Sub

    ''' <summary>
    ''' Works on a deep copy, so a failed Save leaves _data exactly as it was.
    ''' </summary>
    Private Function CloneData() As BenchedSurfacePreferencesData
        Return JsonSerializer.Deserialize(Of BenchedSurfacePreferencesData)(JsonSerializer.Serialize(_data, Options), Options)
    End Function

    ''' <summary>
    ''' The in-memory data changes only after the move succeeds. If the write or the move fails, the
    ''' finally block deletes any leftover temporary file and the exception propagates.
    ''' </summary>
    Private Sub Save(data As BenchedSurfacePreferencesData)
        Dim json = JsonSerializer.Serialize(data, Options)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
        ' A fresh GUID in the name keeps two saves from sharing a temporary file.
        Dim tempPath = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(tempPath, json)
            FileMove(tempPath, _path, True)
            _data = data
        Finally
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub
End Class

''' <summary>
''' Asks for a template name and exposes it through TemplateName only when the dialog is accepted.
''' </summary>
Public NotInheritable Class BenchedSurfaceTemplateNameDialog
    Inherits ParameterWindow

    Private ReadOnly _NameTextBox As TextBox
    Private ReadOnly _MessageTextBlock As TextBlock
    Public ReadOnly Property TemplateName As String

    Public Sub New(initialName As String)
        Title = BenchedSurfaceDialog.Text("Templates.NameTitle")
        Width = 420
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        Dim panel As New StackPanel With {.Margin = New Thickness(16)}
        With panel.Children
            .Add(New TextBlock With {.Text = BenchedSurfaceDialog.Text("Templates.Name"), .TextWrapping = TextWrapping.Wrap})
            _NameTextBox = New TextBox With {.Text = initialName, .MaxLength = 80, .Margin = New Thickness(0, 8, 0, 8), .Padding = New Thickness(5)}
            .Add(_NameTextBox)
            _MessageTextBlock = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.DarkOrange}
            .Add(_MessageTextBlock)

            Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
            Dim saveButton As New Button With {.Content = BenchedSurfaceDialog.Text("Templates.SaveName"), .IsDefault = True, .MinWidth = 90, .Padding = New Thickness(8, 4, 8, 4)}
            Dim cancelButton As New Button With {.Content = BenchedSurfaceDialog.Text("Templates.Cancel"), .IsCancel = True, .MinWidth = 90, .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(8, 0, 0, 0)}
            AddHandler saveButton.Click, AddressOf Save
            buttons.Children.Add(saveButton)
            buttons.Children.Add(cancelButton)
            .Add(buttons)
        End With
        Content = panel
        AddHandler Loaded, AddressOf PrepareDialog
    End Sub
    ''' <summary>
    ''' A name that is empty after trimming shows a message and keeps the dialog open. A valid name
    ''' is stored, and setting DialogResult closes the dialog.
    ''' </summary>
    Private Sub Save()
        Dim name = _NameTextBox.Text.Trim()
        If name.Length = 0 OrElse name.Length > 80 Then
            _MessageTextBlock.Text = BenchedSurfaceDialog.Text("Templates.InvalidName")
            Return
        End If
        _TemplateName = name
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Takes on the owner's colours when there is an owner, then selects the initial name so typing
    ''' replaces it.
    ''' </summary>
    Private Sub PrepareDialog()
        If Owner IsNot Nothing Then
            Background = Owner.Background
            Foreground = Owner.Foreground
        End If
        _NameTextBox.Focus()
        _NameTextBox.SelectAll()
    End Sub
End Class
