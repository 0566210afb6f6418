' Supplies the report form's preview step, a few drawing and dialog helpers, XML import and export
' of report templates, and a descriptor for a data block. PreviewAsync waits for the calculation
' to finish, then hands LastResult and the current configuration to ReportPreview.
' TemplateNameDialog stays open until ReportTemplateStore.ValidName accepts the typed name.
' PlantillasInformeNuevo.Abrir chooses a reader from the XML root element name. Guardar validates
' a configuration and then writes it through a temporary file.
Option Strict Off

Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports QuavaRex.Display

Partial Public Class ParallelBlockReportForm
    Inherits Form

    ''' <summary>
    ''' The calculation is awaited first because the preview reads LastResult, which would otherwise
    ''' still hold the previous run's result.
    ''' </summary>
    Private Async Function PreviewAsync() As Task
        Await CalculateAsync()
        ReportPreview.ShowReport(LastResult, _configuration, Me)
    End Function
End Class

Friend Class ReportCard
    Inherits Panel

    Public ReadOnly Body As New Panel With {.Dock = DockStyle.Fill}

    Public Sub New(title As String)
        BackColor = Color.White
        Padding = New Padding(14, 10, 14, 12)
        Dim header = New Label With {.Text = title, .Dock = DockStyle.Top, .Height = 31, .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold), .ForeColor = Color.FromArgb(31, 48, 67)}
        ' Body is added before header, so header docks to the top band first and Fill gives Body
        ' the rest of the card.
        Controls.Add(Body)
        Controls.Add(header)
    End Sub

    ''' <summary>
    ''' The border is drawn one pixel inside the width and height so the right and bottom edges are
    ''' not clipped.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen = New Pen(Color.FromArgb(220, 227, 236))
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub
End Class

Friend Class PaperThumbnail
    Inherits Control

    ''' <summary>
    ''' The size is in centimetres and is scaled to fit the control. The caption multiplies it by
    ''' ten to show millimetres.
    ''' </summary>
    Public Property PageSizeCm As New SizeF(29.7F, 21.0F)

    Public Sub New()
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Below these sizes the 24 px horizontal margin or the 38 px vertical margin would leave
        ' little or no room, and the scale factor could reach zero or below.
        If Width < 25 OrElse Height < 44 Then Return

        ' The smaller ratio keeps the aspect ratio. With a 200×150 control and a 29.7×21 page, the
        ' ratios are 176/29.7≈5.93 and 112/21≈5.33. The factor becomes 5.33, which gives a
        ' 158.4×112 sheet.
        Dim factor = Math.Min((Width - 24) / PageSizeCm.Width, (Height - 38) / PageSizeCm.Height)
        Dim paperSize = New SizeF(PageSizeCm.Width * factor, PageSizeCm.Height * factor)
        ' Vertical centring leaves out the bottom 25 px kept for the caption. In the example
        ' above, x is (200−158.4)/2=20.8 and y is (125−112)/2=6.5.
        Dim rect = New RectangleF((Width - paperSize.Width) / 2, (Height - 25 - paperSize.Height) / 2, paperSize.Width, paperSize.Height)
        Using shadow = New SolidBrush(Color.FromArgb(227, 232, 239)), border = New Pen(Color.FromArgb(146, 165, 186)), ink = New SolidBrush(Color.FromArgb(105, 122, 141))
            e.Graphics.FillRectangle(shadow, rect.X + 3, rect.Y + 3, rect.Width, rect.Height)
            e.Graphics.FillRectangle(Brushes.White, rect)
            e.Graphics.DrawRectangle(border, rect.X, rect.Y, rect.Width, rect.Height)
            ' Draws five placeholder text bars at 20%, 32%, 44%, 56% and 68% of the sheet height.
            ' The first bar is steel blue, like a heading.
            For i = 0 To 4
                e.Graphics.FillRectangle(If(i = 0, Brushes.SteelBlue, shadow), rect.X + rect.Width * 0.15F, rect.Y + rect.Height * (0.2F + i * 0.12F), rect.Width * 0.7F, 3.0F)
            Next
            ' A page of 29.7 by 21.0 cm reads as "297 × 210 mm".
            Dim measurement = $"{(PageSizeCm.Width * 10):0.#} × {(PageSizeCm.Height * 10):0.#} mm"
            TextRenderer.DrawText(e.Graphics, measurement, Font, New Rectangle(0, Height - 22, Width, 22), Color.FromArgb(101, 116, 134), TextFormatFlags.HorizontalCenter)
        End Using
    End Sub
End Class

Friend NotInheritable Class TemplateNameDialog
    Inherits Form

    Private ReadOnly _name As New TextBox With {.Name = "templateName", .Dock = DockStyle.Top, .MaxLength = 160}

    ''' <summary>
    ''' The name is validated each time this property is read. The accept handler relies on a
    ''' rejected name raising ArgumentException.
    ''' </summary>
    Public ReadOnly Property TemplateName As String
        Get
            Return ReportTemplateStore.ValidName(_name.Text)
        End Get
    End Property

    Public Sub New(caption As String, initialName As String, language As String)
        DialogLayout.Begin(Me)
        Text = caption
        MyBase.Name = "templateNameDialog"
        Font = New Font("Segoe UI", 10.0F)
        ClientSize = New Size(480, 164)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False

        ' Any Spanish culture gives Spanish labels, and every other language gives English. The
        ' language argument must be a name that GetCultureInfo accepts.
        Dim spanish = CultureInfo.GetCultureInfo(language).TwoLetterISOLanguageName = "es"
        Dim content = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(18)}
        Dim titleLabel = New Label With {.Text = If(spanish, "Nombre de la plantilla", "Template name"), .Dock = DockStyle.Top, .Height = 28}
        ' A null initial name is turned into an empty box.
        _name.Text = If(initialName, "")
        Dim errorLabel = New Label With {.Dock = DockStyle.Bottom, .Height = 25, .ForeColor = Color.Firebrick}
        Dim buttons = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        Dim cancel As New Button With {.Text = If(spanish, "Cancelar", "Cancel"), .DialogResult = DialogResult.Cancel, .AutoSize = True}
        ' The accept button has no DialogResult, so clicking it does not close the form. Only a
        ' name that passes validation sets OK below, while Cancel closes straight away.
        Dim accept As New Button With {.Text = If(spanish, "Guardar", "Save"), .Name = "acceptTemplateName", .AutoSize = True}
        AddHandler accept.Click,
         Sub()
             Try
                 ' The value is thrown away; reading the property is done only to run the
                 ' validation.
                 Dim unusedName = TemplateName
                 DialogResult = DialogResult.OK
             Catch e As ArgumentException
                 errorLabel.Text = ReportError.Message(e)
             End Try
         End Sub
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(accept)
        ' Docking follows the reverse of the order in which controls are added. The buttons take
        ' the bottom edge first and the error label sits above them. The title takes the top, and
        ' the text box sits under the title.
        content.Controls.Add(_name)
        content.Controls.Add(titleLabel)
        content.Controls.Add(errorLabel)
        content.Controls.Add(buttons)
        Controls.Add(content)
        AcceptButton = accept
        CancelButton = cancel
        ' Selecting all of the text on show means typing replaces the suggested name.
        AddHandler Shown, Sub()
                              _name.Focus()
                              _name.SelectAll()
                          End Sub
    End Sub
End Class

Public Class PlantillaImportadaNueva

    Public Property Nombre As String

    Public Property Configuracion As ConfiguracionInformeNuevo

    ''' <summary>
    ''' Lists and combo boxes display the template by its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Nombre
    End Function
End Class

Public NotInheritable Class PlantillasInformeNuevo

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The XML round trip makes an independent deep copy. Only members that XmlSerializer writes
    ''' and reads back are carried over.
    ''' </summary>
    Public Shared Function Copiar(config As ConfiguracionInformeNuevo) As ConfiguracionInformeNuevo
        Dim serializador As New Xml.Serialization.XmlSerializer(GetType(ConfiguracionInformeNuevo))
        Using stream As New IO.MemoryStream()
            serializador.Serialize(stream, config)
            stream.Position = 0
            Return DirectCast(serializador.Deserialize(stream), ConfiguracionInformeNuevo)
        End Using
    End Function

    Public Shared Function Abrir(archivo As String) As List(Of PlantillaImportadaNueva)
        ' A document that contains a DTD makes the reader throw, and no external resources are
        ' resolved.
        Dim configuracionXml As New Xml.XmlReaderSettings With {
            .DtdProcessing = Xml.DtdProcessing.Prohibit,
            .XmlResolver = Nothing
        }
        Using reader = Xml.XmlReader.Create(archivo, configuracionXml)
            Dim documento = Xml.Linq.XDocument.Load(reader)
            ' A "ReportTemplates" catalog is handed to ReportTemplateStore, which works from the
            ' file path. The file is therefore opened again there.
            If documento.Root.Name.LocalName = "ReportTemplates" Then Return ReportTemplateStore.ReadCatalog(archivo).Templates
            If documento.Root.Name.LocalName = "ConfiguracionInformeNuevo" Then
                Using lector = documento.CreateReader()
                    Dim config = DirectCast(New Xml.Serialization.XmlSerializer(GetType(ConfiguracionInformeNuevo)).Deserialize(lector), ConfiguracionInformeNuevo)
                    ' A single serialized configuration is validated and returned as one template
                    ' named after its title.
                    MotorInformeNuevo.Validar(config, Nothing)
                    Return New List(Of PlantillaImportadaNueva) From {
                        New PlantillaImportadaNueva With {
                            .Nombre = config.Titulo,
                            .Configuracion = config
                        }
                    }
                End Using
            End If
            ' Any root other than the three recognised names is refused with ArgumentException.
            If documento.Root.Name.LocalName <> "Plantillas" Then Throw New ArgumentException("El archivo no es una plantilla de informes reconocida.")

            Dim resultado As New List(Of PlantillaImportadaNueva)
            For Each elemento In documento.Root.Elements("Plantilla")
                Dim config As New ConfiguracionInformeNuevo With {
                    .Titulo = Texto(elemento, "Titulo"),
                    .NotaPie = Texto(elemento, "Nota_pie")
                }
                Dim volumen As Boolean
                ' A missing or unparsable value leaves the flag False.
                Boolean.TryParse(Texto(elemento, "Volumen"), volumen)
                config.MostrarVolumen = volumen

                ' Each child of Grupos becomes one grouping level in document order, so the first
                ' is level 1 and the second is level 2. Any "orden" value containing "desc" in any
                ' letter case, such as "Descendente", sorts descending. A missing attribute sorts
                ' ascending.
                Dim nivel = 0
                Dim grupos = elemento.Element("Grupos")
                If grupos IsNot Nothing Then
                    For Each campo In grupos.Elements()
                        nivel += 1
                        config.Columnas.Add(New ColumnaInformeNuevo With {
                            .Campo = Atributo(campo, "nombre"),
                            .Titulo = Atributo(campo, "titulo"),
                            .NivelGrupo = nivel,
                            .Descendente = Atributo(campo, "orden").ToUpperInvariant().Contains("DESC")
                        })
                    Next
                End If

                Dim elementos = elemento.Element("Elementos")
                If elementos IsNot Nothing Then
                    For Each campo In elementos.Elements()
                        config.Columnas.Add(New ColumnaInformeNuevo With {
                            .Campo = Atributo(campo, "nombre"),
                            .Titulo = Atributo(campo, "titulo"),
                            .Decimales = Integer.Parse(Atributo(campo, "decimales"), CultureInfo.InvariantCulture),
                            .Agregacion = "Media ponderada"
                        })
                    Next
                End If

                Dim sinSubtotales As Boolean
                ' The default Subtotales is replaced only when Sin_subtotales parses. The stored
                ' flag is then the inverse of that value.
                If Boolean.TryParse(Texto(elemento, "Sin_subtotales"), sinSubtotales) Then config.Subtotales = Not sinSubtotales
                resultado.Add(New PlantillaImportadaNueva With {
                    .Nombre = Texto(elemento, "Nombre"),
                    .Configuracion = config
                })
            Next
            Return resultado
        End Using
    End Function

    Private Shared Function Texto(elemento As Xml.Linq.XElement, nombre As String) As String
        ' A missing element gives an empty string rather than Nothing, so callers can parse or
        ' compare without a null check.
        Return If(elemento.Element(nombre)?.Value, "")
    End Function

    Private Shared Function Atributo(elemento As Xml.Linq.XElement, nombre As String) As String
        Return If(elemento.Attribute(nombre)?.Value, "")
    End Function

    Public Shared Sub Guardar(archivo As String, config As ConfiguracionInformeNuevo)
        ' Validation runs before any file is created, so a configuration that fails it leaves the
        ' target untouched.
        MotorInformeNuevo.Validar(config, Nothing)
        Dim serializador As New Xml.Serialization.XmlSerializer(GetType(ConfiguracionInformeNuevo))
        ' A GUID-named temporary file in the target's own directory keeps concurrent saves apart,
        ' and Replace and Move stay within the same folder.
        Dim temporal As String = archivo & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using stream As FileStream = IO.File.Create(temporal)
                serializador.Serialize(stream, config)
            End Using
            If IO.File.Exists(archivo) Then
                ' Replace swaps the new content in without a backup file and ignores metadata
                ' merge errors. Move is used only when there is no file to replace.
                IO.File.Replace(temporal, archivo, Nothing, True)
            Else
                IO.File.Move(temporal, archivo)
            End If
        Finally
            ' After a successful Replace or Move the temporary file no longer exists. This removes
            ' it only when a step before that failed.
            If IO.File.Exists(temporal) Then IO.File.Delete(temporal)
        End Try
    End Sub
End Class

Public NotInheritable Class ReportBlockSource

    Public Property Name As String

    Public Property Origin As String

    Public Property DatabaseType As String = "MDBFREE"

    Public Property Count As Integer

    Public Property Schema As DataTable

    Public Property VolumeField As String

    Public Property WeightField As String

    Public Property FactorField As String

    Public Property GradeFields As String()

    Public Property GroupField As String

    ''' <summary>
    ''' Loading is supplied per source as a delegate that takes a string array and a cancellation
    ''' token and asynchronously returns a DataTable.
    ''' </summary>
    Public Property Read As Func(Of String(), Threading.CancellationToken, Task(Of DataTable))
End Class
