''' <summary>
''' View models for a property-grid row and its option lists. PropVM carries one flag per editor
''' kind (boolean, text, selection, string or legend selection, numeric, slider, color) plus the
''' value for each. A real value change calls Raise and then the matching Friend Apply…ToModel
''' callback if one is set. Slider drags follow a lifecycle: BeginSliderEdit records the start
''' value, NumericValue changes during the drag go to ApplyNumericPreviewToModel, and
''' CommitSliderEdit or CancelSliderEdit ends the drag. LegendOptionVM turns legend preview data
''' into rows of text and frozen brushes.
''' </summary>
Public Class PropOptionVM
    Public Property Value As Integer
    Public Property DisplayName As String
End Class

Public Class LegendPreviewRowVM
    Public Property Text As String
    Public Property Color As System.Windows.Media.Brush
End Class

Public Class LegendOptionVM
    Public Property Name As String
    Public ReadOnly Property Rows As New System.Collections.ObjectModel.ObservableCollection(Of LegendPreviewRowVM)()
    Public ReadOnly Property HasPreview As Boolean
        Get
            ' Computed on each read; no change notification is raised when Rows changes.
            Return Rows.Count > 0
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(preview As RMFreeCore.Models.LegendPreviewData)
        ' A Nothing preview, Nothing row list or Nothing row is skipped rather than failing, which
        ' leaves Name Nothing or Rows shorter; HasPreview then reports whether any row was added.
        If preview IsNot Nothing Then
            Name = preview.Name
            If preview.Rows IsNot Nothing Then
                For Each previewRow In preview.Rows
                    If previewRow IsNot Nothing Then
                        Rows.Add(New LegendPreviewRowVM() With {
                            .Text = previewRow.Text,
                            .Color = CreateBrush(previewRow.ColorArgb)
                        })
                    End If
                Next
            End If
        End If
    End Sub

    Private Shared Function CreateBrush(argb As Integer) As System.Windows.Media.Brush
        ' Shift-and-mask splits AARRGGBB: &H80FF0000 gives alpha 128, red 255, green 0, blue 0.
        Dim alpha = CByte((argb >> 24) And &HFF)
        Dim red = CByte((argb >> 16) And &HFF)
        Dim green = CByte((argb >> 8) And &HFF)
        Dim blue = CByte(argb And &HFF)

        Dim brush As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(alpha, red, green, blue))
        ' A frozen brush is read-only in WPF and can be shared across threads.
        brush.Freeze()

        Return brush
    End Function
End Class

Public Class PropVM
    Inherits VmBase
    Public Property Name As String
    Public Property Value As String
    Public Property IsBooleanEditor As Boolean
    Public Property IsTextEditor As Boolean
    Public Property IsMultilineEditor As Boolean
    Private _boolValue As Boolean
    ''' <summary>
    ''' Rows start enabled; BeginSliderEdit refuses to start while disabled.
    ''' </summary>
    Private _isEnabled As Boolean = True
    Private _isStatusMessage As Boolean
    Public Property NumericEditorWidth As Double = 90
    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            If _isEnabled <> value Then
                _isEnabled = value
                Raise(NameOf(IsEnabled))
            End If
        End Set
    End Property

    Public Property IsStatusMessage As Boolean
        Get
            Return _isStatusMessage
        End Get
        Set(value As Boolean)
            If _isStatusMessage <> value Then
                _isStatusMessage = value
                Raise(NameOf(IsStatusMessage))
            End If
        End Set
    End Property

    Public Property BoolValue As Boolean
        Get
            Return _boolValue
        End Get
        Set(value As Boolean)
            If _boolValue <> value Then
                _boolValue = value
                Raise(NameOf(BoolValue))
                ' Runs after Raise and only on a real change, so reassigning the current value
                ' never reaches the model.
                ApplyBooleanToModel?.Invoke(value)
            End If
        End Set
    End Property

    Friend Property ApplyBooleanToModel As Action(Of Boolean)
    Friend Property ApplyNumericPreviewToModel As Action(Of Double)

    ' ======== EDITOR DE SELECCIÓN (RadioButtons) ========
    Public Property IsSelectionEditor As Boolean
    Public ReadOnly Property Options As New System.Collections.ObjectModel.ObservableCollection(Of PropOptionVM)()

    Private _selectedIntegerValue As Integer
    Public Property SelectedIntegerValue As Integer
        Get
            Return _selectedIntegerValue
        End Get
        Set(value As Integer)
            ' The field starts at 0, so choosing the option whose Value is 0 on a fresh row
            ' triggers neither Raise nor ApplyIntegerToModel.
            If _selectedIntegerValue <> value Then
                _selectedIntegerValue = value
                Raise(NameOf(SelectedIntegerValue))                ' <-- levanta solo 1 vez
                ApplyIntegerToModel?.Invoke(value)
            End If
        End Set
    End Property

    Friend Property ApplyIntegerToModel As Action(Of Integer)

    ' ======== EDITOR DE SELECCIÓN DE TEXTO (ComboBoxes) ========
    Public Property IsStringSelectionEditor As Boolean
    Public ReadOnly Property StringOptions As New System.Collections.ObjectModel.ObservableCollection(Of String)()
    Public Property IsLegendSelectionEditor As Boolean
    Public ReadOnly Property LegendOptions As New System.Collections.ObjectModel.ObservableCollection(Of LegendOptionVM)()

    Private _selectedStringValue As String = ""
    Public Property SelectedStringValue As String
        Get
            Return _selectedStringValue
        End Get
        Set(value As String)
            ' For legend editors a Nothing assignment is dropped and the old selection kept; for
            ' other editors Nothing becomes an empty string.
            If IsLegendSelectionEditor AndAlso value Is Nothing Then
                Return
            End If

            Dim normalized = If(value, "")
            ' Ordinal comparison: a case-only change such as "abc" to "ABC" counts as a change and
            ' reaches the model.
            If Not String.Equals(_selectedStringValue, normalized, StringComparison.Ordinal) Then
                _selectedStringValue = normalized
                Raise(NameOf(SelectedStringValue))                ' <-- lo mismo
                ApplyStringToModel?.Invoke(normalized)
            End If
        End Set
    End Property

    Friend Property ApplyStringToModel As Action(Of String)

    ' ======== EDITOR NUMÉRICO (Decimales / TextBox) ========
    Public Property IsNumericEditor As Boolean
    Public Property NumericDecimals As Integer = 2
    Public Property NumericMinimum As Double?
    Public Property NumericMaximum As Double?

    ' ======== SLIDER (TextBox base + Slider) ========
    Public Property IsSliderEditor As Boolean
    Public Property SliderMinimum As Double
    Public Property SliderMaximum As Double = 100.0
    Public Property SliderSmallChange As Double = 1.0
    Public Property SliderLargeChange As Double = 10.0
    Public Property SliderWheelChange As Double = 0.1
    Private _isSliderEditing As Boolean
    Private _sliderStartValue As Double
    Private _numericValue As Double
    ' Slider
    Public Property NumericValue As Double
        Get
            Return _numericValue
        End Get
        Set(value As Double)
            ' NaN and infinities are dropped silently, leaving the previous value.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Return
            End If
            If IsSliderEditor Then
                ' Slider values are clamped to the slider range, so with the defaults 0 and 100 a
                ' value of 150 becomes 100; other numeric editors keep the raw value here.
                value = Math.Max(SliderMinimum, Math.Min(SliderMaximum, value))
            End If
            If Not _numericValue.Equals(value) Then
                _numericValue = value
                Raise(NameOf(NumericValue))
                Raise(NameOf(NumericText))
                ' Only a drag started by BeginSliderEdit sends previews; otherwise this setter
                ' never touches the model, and final values go through CommitSliderEdit or
                ' CommitNumericValue.
                If _isSliderEditing Then
                    ApplyNumericPreviewToModel?.Invoke(value)
                End If
            End If
        End Set
    End Property

    ' TextBox (texto con NumericDecimals)
    Public ReadOnly Property NumericText As String
        Get
            ' Decimals are limited to 0..10 and trailing zeros are dropped: with 2, 3.14159 shows
            ' as "3.14" and 3.5 as "3.5"; the current culture picks the decimal separator.
            Dim decs = Math.Max(0, Math.Min(10, NumericDecimals))
            Dim fmt As String = If(decs = 0, "0", "0." & New String("#"c, decs))
            Return _numericValue.ToString(fmt, System.Globalization.CultureInfo.CurrentCulture)
        End Get
    End Property

    ' Llamar desde el View en LostFocus o Enter del TextBox
    Public Sub CommitNumericValue(value As Double)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return
        ' Text commits clamp to NumericMinimum/NumericMaximum, not the slider range, and write the
        ' field directly, so the setter's slider clamp does not apply here.
        If NumericMinimum.HasValue Then value = Math.Max(NumericMinimum.Value, value)
        If NumericMaximum.HasValue Then value = Math.Min(NumericMaximum.Value, value)
        ' Within 1e-12 the value counts as unchanged, but NumericText is still raised so the box
        ' shows the formatted value again; a typed 3.140 redisplays as 3.14.
        If Math.Abs(_numericValue - value) < 0.000000000001 Then
            Raise(NameOf(NumericText))
            Return
        End If
        _numericValue = value
        Raise(NameOf(NumericValue))
        Raise(NameOf(NumericText))
        ApplyNumericToModel?.Invoke(value)
    End Sub
    ' --- Lifecycle de edición del slider (Mouse down / up) ---
    Public Sub BeginSliderEdit()
        ' Ignored while disabled, on non-slider rows, or when a drag is already running, so the
        ' start value is captured once per drag.
        If Not IsEnabled OrElse Not IsSliderEditor OrElse _isSliderEditing Then Return
        _sliderStartValue = _numericValue
        _isSliderEditing = True
        ' No aplica nada al modelo aquí: deja la preview en el valor actual.
    End Sub

    Public Sub CommitSliderEdit()
        If Not _isSliderEditing Then Return
        _isSliderEditing = False
        Dim newValue = _numericValue
        ' Evita re-apply si no hubo cambio
        If Math.Abs(newValue - _sliderStartValue) < 0.000000000001 Then Return
        ' Paso final: restaura al valor inicial en modelo/preview y luego aplica el definitivo
        ApplyNumericPreviewToModel?.Invoke(_sliderStartValue)
        ' The preview call just before it puts the model back at the pre-drag value, so this final
        ' apply starts from the same state as a commit without any drag.
        ApplyNumericToModel?.Invoke(newValue)
    End Sub

    Public Sub CancelSliderEdit()
        If Not _isSliderEditing Then Return
        _isSliderEditing = False
        Dim startValue = _sliderStartValue
        ' Restores the model through the preview path first, then sets the field directly,
        ' bypassing the setter so no further preview is sent and no clamp applies.
        ApplyNumericPreviewToModel?.Invoke(startValue)
        _numericValue = startValue
        Raise(NameOf(NumericValue))
        Raise(NameOf(NumericText))
        ' No llama ApplyNumericToModel
    End Sub

    Friend Property ApplyNumericToModel As Action(Of Double)

    ' ======== EDITOR DE COLOR ========
    Public Property IsColorEditor As Boolean
    Private _colorArgb As Integer
    Private _color As System.Windows.Media.Brush = System.Windows.Media.Brushes.Transparent
    Public Property ColorArgb As Integer
        Get
            Return _colorArgb
        End Get
        Set(value As Integer)
            ' Every change builds a new, unfrozen brush; both ColorArgb and Color are raised,
            ' since Color has no setter of its own.
            If _colorArgb <> value OrElse _color Is Nothing Then
                _colorArgb = value
                _color = New System.Windows.Media.SolidColorBrush(ArgbToMediaColor(value))
                Raise(NameOf(ColorArgb))
                Raise(NameOf(Color))
                ApplyColorToModel?.Invoke(value)
            End If
        End Set
    End Property

    Private Shared Function ArgbToMediaColor(argb As Integer) As System.Windows.Media.Color
        Dim a = CByte((argb >> 24) And &HFF)
        Dim r = CByte((argb >> 16) And &HFF)
        Dim g = CByte((argb >> 8) And &HFF)
        Dim b = CByte(argb And &HFF)
        Return System.Windows.Media.Color.FromArgb(a, r, g, b)
    End Function

    Public ReadOnly Property Color As System.Windows.Media.Brush
        Get
            Return _color
        End Get
    End Property


    Friend Property ApplyColorToModel As Action(Of Integer)

End Class
