' Builds the small, uniformly styled controls the form's layout code puts together: a muted
' caption label, a block that stacks a caption over its editor, and a flat white secondary button.
' FieldBlock reuses LabelFor, so every field caption gets the same color and 6-pixel bottom gap.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports QuavaRex.Display
Imports RMFreeCore

Partial Public Class ParallelBlockReportForm
    Inherits System.Windows.Forms.Form

    Private Function LabelFor(ByVal text As String) As Label
        Return New Label With {.Text = text, .AutoSize = True, .ForeColor = Muted, .Margin = New Padding(0, 0, 0, 6)}
    End Function

    Private Function FieldBlock(ByVal label As String, ByVal editor As Control) As Control
        ' A top-down panel that does not wrap keeps the caption directly above the editor, and the
        ' 24-pixel right margin spaces blocks placed side by side.
        Dim block As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
            .AutoSize = True, .Margin = New Padding(0, 0, 24, 0)}
        block.Controls.Add(LabelFor(label))
        ' Setting the editor's margin to zero lines it up flush under the caption, and it
        ' overwrites any margin the caller had set.
        editor.Margin = New Padding(0)
        block.Controls.Add(editor)

        Return block
    End Function

    Private Function Secondary(ByVal text As String) As Button
        Dim b As New Button With {.Text = text, .AutoSize = True, .Padding = New Padding(12, 7, 12, 7),
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = Ink, .Margin = New Padding(0, 0, 10, 0)}
        b.FlatAppearance.BorderColor = Color.FromArgb(210, 219, 230)
        Return b
    End Function

End Class
