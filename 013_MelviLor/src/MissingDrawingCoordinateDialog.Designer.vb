Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms

Partial Public NotInheritable Class MissingDrawingCoordinateDialog

    Private ReadOnly _prompt As New Label With {
        .AutoSize = True,
        .MaximumSize = New Size(440, 0)
    }
    Private ReadOnly _value As New TextBox With {
        .Dock = DockStyle.Top
    }
    Private ReadOnly _error As New Label With {
        .AutoSize = True,
        .MaximumSize = New Size(440, 0)
    }
    Private ReadOnly _accept As New Button With {
        .AutoSize = True
    }
    Private ReadOnly _cancel As New Button With {
        .AutoSize = True,
        .DialogResult = DialogResult.Cancel
    }

End Class
