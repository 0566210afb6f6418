' A modal window for editing a grid increment, which must be a positive whole number. The
' constructor builds the whole layout in code and puts the current increment in the text box. The
' accept button checks the text with TryParseIncrement. Only when the text is valid does it update
' Increment and set DialogResult to True, which closes the window. Cancelling leaves Increment at
' its starting value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls

Public NotInheritable Class DrawingGridDialog
    Inherits ParameterWindow

    Private ReadOnly _value As New TextBox With {
        .MinHeight = 28,
        .Margin = New Thickness(0, 10, 0, 0)
    }
    Private ReadOnly _error As New TextBlock With {
        .TextWrapping = TextWrapping.Wrap,
        .Margin = New Thickness(0, 8, 0, 0)
    }

    ''' <summary>
    ''' Holds the value passed to the constructor, and after a successful accept it holds the parsed
    ''' value; callers should read it only when the dialog returned True.
    ''' </summary>
    Public Property Increment As Integer

    Public Sub New(increment As Integer)
        Me.Increment = increment
        Width = 440
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Localize(Me, TitleProperty, "DrawingGrid", "Title")

        Dim body As New StackPanel With {.Margin = New Thickness(18)}
        Content = body

        Dim hint As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
        Localize(hint, TextBlock.TextProperty, "DrawingGrid", "Hint")
        body.Children.Add(hint)

        ' Formatted with the current culture so that TryParseIncrement, which parses with the same
        ' culture, reads it back unchanged.
        _value.Text = increment.ToString(CultureInfo.CurrentCulture)
        Localize(_value, AutomationProperties.NameProperty, "DrawingGrid", "Title")
        body.Children.Add(_value)
        body.Children.Add(_error)

        Dim buttons As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 14, 0, 0)
        }
        Dim accept As New Button With {.IsDefault = True, .MinWidth = 90, .Padding = New Thickness(10, 5, 10, 5)}
        Dim cancel As New Button With {.IsCancel = True, .MinWidth = 90, .Padding = accept.Padding, .Margin = New Thickness(8, 0, 0, 0)}
        Localize(accept, ContentControl.ContentProperty, "DrawingGrid", "Accept")
        Localize(cancel, ContentControl.ContentProperty, "DrawingGrid", "Cancel")
        AddHandler accept.Click, Sub()
                                     Dim parsed As Integer
                                     ' On invalid input the window stays open, shows the localized
                                     ' error and selects the text so the next keystroke replaces
                                     ' it.
                                     If Not TryParseIncrement(_value.Text, parsed) Then
                                         Localize(_error, TextBlock.TextProperty, "DrawingGrid", "Invalid")
                                         _value.Focus()
                                         _value.SelectAll()
                                         Return
                                     End If
                                     Me.Increment = parsed
                                     DialogResult = True
                                 End Sub
        buttons.Children.Add(accept)
        buttons.Children.Add(cancel)
        body.Children.Add(buttons)
        ' Focus is set once the window has rendered, so the pre-selected text box is ready for
        ' typing as soon as the dialog appears.
        AddHandler ContentRendered, Sub()
                                        _value.Focus()
                                        _value.SelectAll()
                                    End Sub
    End Sub

    ''' <summary>
    ''' Parses an optional sign with surrounding whitespace in the current culture, then rejects
    ''' zero and negatives: "5" gives True, while "0", "-3" and "2.5" give False. A parsed "-3"
    ''' still leaves -3 in increment, so callers must ignore increment whenever the result is False.
    ''' </summary>
    Public Shared Function TryParseIncrement(text As String, ByRef increment As Integer) As Boolean
        Return Integer.TryParse(text, NumberStyles.Integer, CultureInfo.CurrentCulture, increment) AndAlso increment > 0
    End Function

End Class
