' Asks the user for a coordinate on a named axis, prefilled with a given value, in a fixed
' dark-or-light themed dialog. The constructor builds the layout and wires the handlers.
' RefreshToolLanguage fills every caption, and can be called again to relabel the dialog. On
' Accept, OnAcceptClick parses the text with the current culture and keeps the dialog open on bad
' input. Callers read Coordinate after an OK result; on cancel it still holds the constructor
' value.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Windows.Forms

Partial Public NotInheritable Class MissingDrawingCoordinateDialog
    Inherits LocalizedToolForm

    Private ReadOnly _axis As String

    Public Property Coordinate As Double

    Public Sub New(axis As String, value As Double, dark As Boolean)
        _axis = axis
        Coordinate = value
        ' Sets the theme flag before RefreshToolTheme applies it at the end of the constructor.
        LocalizedToolForm.SetDarkMode(dark)

        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim content As New TableLayoutPanel() With {
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16),
            .ColumnCount = 1
        }
        content.Controls.Add(_prompt)
        content.Controls.Add(_value)
        content.Controls.Add(_error)
        ' G17 round-trips the double, so accepting untouched text returns the same value; 0.1
        ' shows as 0.10000000000000001.
        _value.Text = value.ToString("G17", CultureInfo.CurrentCulture)

        Dim buttons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Fill
        }
        ' RightToLeft flow puts the first-added Cancel at the far right, with Accept to its left.
        buttons.Controls.Add(_cancel)
        buttons.Controls.Add(_accept)
        content.Controls.Add(buttons)

        Controls.Add(content)
        AcceptButton = _accept
        CancelButton = _cancel

        AddHandler _accept.Click, AddressOf OnAcceptClick
        AddHandler Shown, AddressOf OnShownFocusValue

        RefreshToolLanguage()
        RefreshToolTheme()
    End Sub

    Private Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("FrmDraw", key, args)
    End Function

    Protected Overrides Sub RefreshToolLanguage()
        Text = T("Finish.MissingCoordinateTitle")
        _prompt.Text = T("Finish.MissingCoordinatePrompt", _axis)
        _accept.Text = T("Finish.AcceptCoordinate")
        _cancel.Text = T("Finish.CancelCoordinate")
        ' The error text is re-translated only when an error is showing, so a language refresh
        ' never makes it appear.
        If _error.Text.Length > 0 Then
            _error.Text = T("Finish.InvalidCoordinate")
        End If
    End Sub

    Private Sub OnAcceptClick(sender As Object, e As EventArgs)
        Dim value As Double
        ' A number that parses but fails IsFinite is rejected too.
        If Not Double.TryParse(_value.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse
           Not IsFinite(value) Then
            _error.Text = T("Finish.InvalidCoordinate")
            _value.Focus()
            Return
        End If

        Coordinate = value
        ' Setting DialogResult closes the modal dialog.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub OnShownFocusValue(sender As Object, e As EventArgs)
        _value.Focus()
        ' Runs once the dialog is visible, so the selected prefill is replaced by typing.
        _value.SelectAll()
    End Sub

End Class
