' Writes a DataTable to CSV or JSON files, and builds a report definition (RDL XML) string from
' the table's columns and a configuration object. Columnas is the shared filter: when the table's
' "InformeGenerico" extended property is a boxed True, the TipoFila column is dropped from every
' exported or displayed column list. Definicion still declares every table column as a dataset
' field, so row-styling expressions can read TipoFila even when it is not shown.
' DefinicionParalela hands the same inputs to FormatoInformeParalelo.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Public NotInheritable Class SalidaInformeNuevo
    ''' <summary>
    ''' The private constructor blocks instantiation, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Columnas"
    ''' <summary>
    ''' Columnas a exportar. Sin la columna TipoFila en los informes genéricos.
    ''' </summary>
    Public Shared Function Columnas(ByVal datos As DataTable) As List(Of DataColumn)
        ' Only a stored Boolean True matches. A missing key (Nothing) or a string "True" leaves
        ' every column in.
        Dim informeGenerico = Object.Equals(datos.ExtendedProperties("InformeGenerico"), True)
        Return datos.Columns.Cast(Of DataColumn)().Where(
            Function(c) Not informeGenerico OrElse c.ColumnName <> "TipoFila"
        ).ToList()
    End Function
#End Region

#Region "Datos a disco"
    Public Shared Sub ExportarCsv(ByVal archivo As String, ByVal datos As DataTable)
        ' Append is False, so an existing file is overwritten. The UTF-8 encoder writes a byte
        ' order mark first.
        Using w As New StreamWriter(archivo, False, New UTF8Encoding(True))
            Dim cols = Columnas(datos)
            ' The header row uses each column's Caption, not its ColumnName, and separates cells
            ' with semicolons.
            w.WriteLine(String.Join(";", cols.Select(Function(c) CeldaCsv(c.Caption))))
            For Each fila As DataRow In datos.Rows
                ' DBNull becomes an empty cell. Other values are formatted with the machine's
                ' current culture, so 1234.5 is written as "1234,5" under es-ES.
                w.WriteLine(String.Join(";", cols.Select(Function(c) CeldaCsv(If(IsDBNull(fila(c)), "", Convert.ToString(fila(c), CultureInfo.CurrentCulture))))))
            Next
        End Using
    End Sub
    Private Shared Function CeldaCsv(ByVal valor As String) As String
        ' Protección básica frente a inyección de fórmulas en Excel
        If valor.Length > 0 AndAlso "=+@".Contains(valor(0)) Then valor = "'" & valor
        ' Every cell is quoted and inner quotes are doubled: a"b becomes "a""b".
        Return """" & valor.Replace("""", """""") & """"
    End Function
    Public Shared Sub ExportarJson(ByVal archivo As String, ByVal datos As DataTable)
        Dim filas As New List(Of Dictionary(Of String, Object))()
        For Each fila As DataRow In datos.Rows
            Dim objeto As New Dictionary(Of String, Object)()
            For Each col As DataColumn In Columnas(datos)
                ' DBNull maps to Nothing, so it serializes as JSON null. Keys are ColumnName,
                ' matching the Campo entries in the wrapper.
                objeto(col.ColumnName) = If(IsDBNull(fila(col)), Nothing, fila(col))
            Next
            filas.Add(objeto)
        Next
        ' The output is an object whose Columnas array pairs each field name (Campo) with its
        ' caption (Titulo), plus the Filas list of row dictionaries.
        Dim envoltorio = New With {
            .Columnas = Columnas(datos).Select(Function(c) New With {.Campo = c.ColumnName, .Titulo = c.Caption}).ToArray(),
            .Filas = filas
        }
        ' Unlike the CSV export, this JSON file is written as UTF-8 without a byte order mark.
        File.WriteAllText(archivo, JsonConvert.SerializeObject(envoltorio, Formatting.Indented), New UTF8Encoding(False))
    End Sub
#End Region

#Region "Definición RDL"
    ''' <summary>
    ''' Construye la definición RDL (XML) del informe a partir de las columnas
    ''' de la tabla y la configuración.
    ''' </summary>
    Public Shared Function Definicion(ByVal datos As DataTable, ByVal config As ConfiguracionInformeNuevo) As String
        Dim ns As XNamespace = "http://schemas.microsoft.com/sqlserver/reporting/2005/01/reportdefinition"
        ' These localized labels are inserted only into the page footer expression.
        Dim etPagina = IdiomaInformes.Texto(config, "Página ", "Page ")
        Dim etDe = IdiomaInformes.Texto(config, " de ", " of ")
        Dim cols = Columnas(datos)
        ' The usable width is the page width minus 2.1 cm: the 1 cm left and right margins plus
        ' 0.1 cm. For example, a 21 cm page gives 18.9 cm.
        Dim anchoUtil As Decimal = config.AnchoPagina - 2.1D
        ' Math.Max avoids dividing by zero when there are no columns. Truncating to three decimals
        ' keeps the column total within the usable width: 18.9 / 8 = 2.3625 becomes 2.362.
        Dim anchoCol As Decimal = Math.Floor(anchoUtil / Math.Max(1, cols.Count) * 1000) / 1000
        ' Invariant culture guarantees a "." decimal point, and "0.###" drops trailing zeros, so
        ' 21 gives "21cm" and 2.362 gives "2.362cm".
        Dim Cm As Func(Of Decimal, String) =
            Function(v) v.ToString("0.###", CultureInfo.InvariantCulture) & "cm"

        ' --- Campos de datos ---
        Dim fields As New XElement(ns + "Fields")
        ' This loop runs over all table columns, not the filtered list, so TipoFila stays
        ' available to the row-style expressions below.
        For Each c As DataColumn In datos.Columns
            fields.Add(New XElement(ns + "Field",
                New XAttribute("Name", c.ColumnName),
                New XElement(ns + "DataField", c.ColumnName)))
        Next

        ' --- Tabla ---
        Dim columnasTabla As New XElement(ns + "TableColumns")
        Dim celdasCabecera As New XElement(ns + "TableCells")
        Dim celdasDetalle As New XElement(ns + "TableCells")
        ' The index suffix keeps textbox names unique: header cells are H0, H1… and detail cells
        ' are D0, D1….
        For i As Integer = 0 To cols.Count - 1
            Dim c = cols(i)
            columnasTabla.Add(New XElement(ns + "TableColumn", New XElement(ns + "Width", Cm(anchoCol))))

            Dim estiloCabecera As New XElement(ns + "Style",
                New XElement(ns + "BackgroundColor", "SteelBlue"),
                New XElement(ns + "Color", "White"),
                New XElement(ns + "FontWeight", "Bold"),
                New XElement(ns + "PaddingLeft", "2pt"),
                New XElement(ns + "PaddingRight", "2pt"))
            celdasCabecera.Add(Celda(ns, "H" & i.ToString(), LiteralReport(IdiomaInformes.TituloMedida(config, c.ColumnName, c.Caption)), estiloCabecera))

            Dim estiloFila As New XElement(ns + "Style",
                New XElement(ns + "FontSize", "9pt"),
                New XElement(ns + "PaddingLeft", "2pt"),
                New XElement(ns + "PaddingRight", "2pt"))
            ' This checks the full table, so Total and Subtotal shading applies even when TipoFila
            ' is hidden from the columns.
            If datos.Columns.Contains("TipoFila") Then
                ' Total rows are LightSteelBlue, Subtotal rows WhiteSmoke, and other rows White.
                ' Both Total and Subtotal rows are bold.
                estiloFila.Add(New XElement(ns + "BackgroundColor",
                    "=IIF(Fields!TipoFila.Value = ""Total"", ""LightSteelBlue"", IIF(Fields!TipoFila.Value = ""Subtotal"", ""WhiteSmoke"", ""White""))"))
                estiloFila.Add(New XElement(ns + "FontWeight",
                    "=IIF(Fields!TipoFila.Value = ""Total"" OR Fields!TipoFila.Value = ""Subtotal"", ""Bold"", ""Normal"")"))
            End If
            If MotorInformeNuevo.EsNumerico(c.DataType) Then
                estiloFila.Add(New XElement(ns + "TextAlign", "Right"))
                ' The decimal count comes from the column's "Decimales" extended property and
                ' defaults to 2: Decimales = 0 gives "N0", and a missing value gives "N2".
                estiloFila.Add(New XElement(ns + "Format", "N" & Convert.ToString(If(c.ExtendedProperties("Decimales"), 2), CultureInfo.InvariantCulture)))
            End If
            ' The expression uses ColumnName verbatim to reference the field declared in the
            ' Fields loop.
            celdasDetalle.Add(Celda(ns, "D" & i.ToString(), "=Fields!" & c.ColumnName & ".Value", estiloFila))
        Next

        ' Top 1.2 cm places the table below the 1 cm title. The header row repeats on each new
        ' page.
        Dim tabla As New XElement(ns + "Table",
            New XAttribute("Name", "TablaInforme"),
            New XElement(ns + "DataSetName", "Informe"),
            New XElement(ns + "Top", "1.2cm"),
            New XElement(ns + "Left", "0cm"),
            columnasTabla,
            New XElement(ns + "Header",
                New XElement(ns + "TableRows",
                             New XElement(ns + "TableRow",
                                          celdasCabecera,
                                          New XElement(ns + "Height", "0.9cm"))),
                New XElement(ns + "RepeatOnNewPage", True)),
            New XElement(ns + "Details",
                         New XElement(ns + "TableRows",
                                      New XElement(ns + "TableRow",
                                                   celdasDetalle,
                                                   New XElement(ns + "Height", "0.6cm")))))

        Dim titulo As New XElement(ns + "Textbox",
            New XAttribute("Name", "Titulo"),
            New XElement(ns + "Top", "0cm"),
            New XElement(ns + "Height", "1cm"),
            New XElement(ns + "Width", Cm(anchoUtil)),
            New XElement(ns + "Value", LiteralReport(config.Titulo)),
            New XElement(ns + "Style",
                         New XElement(ns + "FontSize", "16pt"),
                         New XElement(ns + "FontWeight", "Bold")))

        ' With NotaPie "Nota" and Spanish labels, the value becomes ="Nota" & "     Página " &
        ' Globals!PageNumber & " de " & Globals!TotalPages.
        Dim pageFooter As New XElement(ns + "PageFooter",
            New XElement(ns + "Height", "1cm"),
            New XElement(ns + "PrintOnFirstPage", True),
            New XElement(ns + "PrintOnLastPage", True),
            New XElement(ns + "ReportItems",
                         New XElement(ns + "Textbox",
                                      New XAttribute("Name", "Pie"),
                                      New XElement(ns + "Width", Cm(anchoUtil)),
                                      New XElement(ns + "Height", "1cm"),
                                      New XElement(ns + "Value", LiteralReport(config.NotaPie) & " & ""     " & etPagina & """ & Globals!PageNumber & """ & etDe & """ & Globals!TotalPages"),
                                      New XElement(ns + "Style", New XElement(ns + "FontSize", "8pt")))))

        ' The dataset name "Informe" must match the table's DataSetName. The 1 cm side margins are
        ' the ones already subtracted into anchoUtil. Language takes the culture name returned by
        ' IdiomaInformes.Cultura.
        Dim report As New XElement(ns + "Report",
            New XElement(ns + "DataSources",
                         New XElement(ns + "DataSource", New XAttribute("Name", "Local"),
                                      New XElement(ns + "ConnectionProperties",
                                                   New XElement(ns + "DataProvider", "System.Data.DataSet"),
                                                   New XElement(ns + "ConnectString", "")))),
            New XElement(ns + "DataSets",
                         New XElement(ns + "DataSet", New XAttribute("Name", "Informe"),
                                      fields,
                                      New XElement(ns + "Query",
                                                   New XElement(ns + "DataSourceName", "Local"),
                                                   New XElement(ns + "CommandText", "")))),
            New XElement(ns + "Body",
                         New XElement(ns + "ReportItems", titulo, tabla),
                         New XElement(ns + "Height", "2.7cm")),
            New XElement(ns + "Width", Cm(anchoUtil)),
            New XElement(ns + "PageWidth", Cm(config.AnchoPagina)),
            New XElement(ns + "PageHeight", Cm(config.AltoPagina)),
            New XElement(ns + "TopMargin", "1cm"),
            New XElement(ns + "BottomMargin", "1cm"),
            New XElement(ns + "LeftMargin", "1cm"),
            New XElement(ns + "RightMargin", "1cm"),
            pageFooter,
            New XElement(ns + "Language", IdiomaInformes.Cultura(config).Name))

        ' XDocument.ToString yields the XML without a declaration line.
        Return New XDocument(New Object() {report}).ToString()
    End Function
    ''' <summary>
    ''' Codifica un literal de texto para una expresión =... de RDL.
    ''' </summary>
    Private Shared Function LiteralReport(ByVal texto As String) As String
        ' Null becomes an empty literal, and quotes are doubled: He said "hi" becomes ="He said
        ' ""hi""".
        Return "=""" + (If(texto, "")).Replace("""", """""") + """"
    End Function

    Private Shared Function Celda(ByVal ns As XNamespace, ByVal nombre As String,
                                  ByVal valor As String, ByVal estilo As XElement) As XElement
        ' CanGrow lets a cell expand its row height for long text instead of clipping it.
        Return New XElement(ns + "TableCell",
            New XElement(ns + "ReportItems",
                         New XElement(ns + "Textbox",
                                      New XAttribute("Name", nombre),
                                      New XElement(ns + "CanGrow", True),
                                      New XElement(ns + "Value", valor),
                                      estilo)))
    End Function
#End Region

    ''' <summary>
    ''' Construye la definición RDL con el formato paralelo.
    ''' </summary>
    Public Shared Function DefinicionParalela(ByVal datos As DataTable, ByVal config As ConfiguracionInformeNuevo) As String
        ' All layout logic for this format lives in FormatoInformeParalelo.Definicion.
        Return FormatoInformeParalelo.Definicion(datos, config)
    End Function

End Class
