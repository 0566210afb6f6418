' Keeps a StackPanel of check boxes in step with the project's eligible boreholes, with one box
' per hole, captioned by the supplied function and wrapped by the shared template. The constructor
' only stores its inputs, so nothing appears until Refresh runs. Boxes are cached per hole and
' reused on later rebuilds, so a hole's checked state survives when it leaves the eligible set and
' comes back. Every click on a box invokes the changed callback.
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports GarmeRen

Friend NotInheritable Class SondeoModelChoices
  ''' <summary>
  ''' Plantilla WPF compartida: TextBlock con TextWrapping="Wrap" y Binding al ítem.
  ''' </summary>
  Friend Shared ReadOnly WrappedCaption As DataTemplate = CreateWrappedCaption()

  ''' <summary>
  ''' Each item renders as a TextBlock whose Text binds to the item itself, because the binding has
  ''' no path, so the caption string set as Content shows wrapped.
  ''' </summary>
  Private Shared Function CreateWrappedCaption() As DataTemplate
    Dim presenter As New System.Windows.FrameworkElementFactory(GetType(TextBlock))
    presenter.SetBinding(TextBlock.TextProperty, New System.Windows.Data.Binding())
    presenter.SetValue(TextBlock.TextWrappingProperty, TextWrapping.Wrap)
    Dim dt As New DataTemplate() With {.VisualTree = presenter}
    Return dt
  End Function

  Private ReadOnly _project As ProyectoGeom
  Private ReadOnly _panel As StackPanel
  Private ReadOnly _selectedGroups As HashSet(Of Integer)
  Private ReadOnly _changed As Action
  Private ReadOnly _caption As Func(Of Sondeo, String)
  Private ReadOnly _choices As New Dictionary(Of Sondeo, CheckBox)

  Public Sub New(project As ProyectoGeom,
                 panel As StackPanel,
                 selected As IEnumerable(Of Integer),
                 caption As Func(Of Sondeo, String),
                 changed As Action)
    _project = project
    _panel = panel
    ' A null selection becomes an empty set, which makes every newly created box start checked.
    _selectedGroups = If(selected, Enumerable.Empty(Of Integer)()).ToHashSet()
    _caption = caption
    _changed = changed
  End Sub

  ''' <summary>
  ''' Sincroniza el contenido del panel con los sondeos elegibles; conserva las elecciones ya hechas.
  ''' Devuelve False si las casillas ya reflejan el conjunto actual.
  ''' </summary>
  Public Function Refresh() As Boolean
    Dim eligibleHoles = LithologyModelOperations.EligibleHoles(_project).ToArray()
    Dim eligibles = eligibleHoles.ToHashSet()

    Dim checkBoxes As IEnumerable(Of CheckBox) = _panel.Children.OfType(Of CheckBox)()
    Dim actualesVigentes = checkBoxes.Select(Function(c As CheckBox) CType(c.Tag, Sondeo)).ToHashSet()

    ' SetEquals ignores order, so if only the order of eligible holes changes, the panel is not
    ' rebuilt and Refresh returns False.
    If actualesVigentes.SetEquals(eligibles) Then Return False

    _panel.Children.Clear()
    For Each hole As Sondeo In eligibleHoles
      Dim cb As CheckBox = Nothing

      ' A reused box keeps its current check state. Only a hole without a cached box takes its
      ' initial state from the selected group indexes.
      If Not _choices.TryGetValue(hole, cb) Then

        cb = New CheckBox With {
          .Content = _caption(hole),
          .ContentTemplate = WrappedCaption,
          .HorizontalContentAlignment = HorizontalAlignment.Stretch,
          .Tag = hole,
          .IsChecked = (_selectedGroups.Count = 0 OrElse _selectedGroups.Contains(hole.GroupIndex)),
          .Margin = New Thickness(0, 2, 0, 2)
        }
        ' This is a resource reference, so the foreground follows later changes to the
        ' AppForegroundBrush resource.
        cb.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        AddHandler cb.Click, Sub() _changed()
        _choices.Add(hole, cb)
      End If

      _panel.Children.Add(cb)
    Next
    Return True
  End Function
End Class
