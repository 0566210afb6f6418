' Reshapes the standard report output so that subtotal rows sit above the rows they summarize,
' then builds a paginated RDL layout on top of the standard definition. Preparar rebuilds the row
' order as a tree, and AgregarNodo writes that tree back depth-first while blanking group columns.
' Definicion replaces the body items with one table per horizontal page. Each table repeats the
' group and measure columns and takes the next slice of grade columns. Both methods name group
' columns as "C" plus the column index and order them by NivelGrupo. Both rely on the TipoFila
' values Total, Subtotal and Detalle, and on subtotal labels that end in the level number.
Imports System.Globalization
Imports System.Xml.Linq

''' <summary>
''' Formato experimental para informes paralelos. No modifica MotorInformeNuevo ni
''' ConstructorInformes; solo transforma la salida estándar y genera el RDL paginado.
''' </summary>
Public NotInheritable Class FormatoInformeParalelo

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tree node for one non-total row. Nivel runs from 1 to the group count for subtotals and is
    ''' the group count plus one for detail rows. Hijos holds the rows a subtotal summarizes, in
    ''' input order.
    ''' </summary>
    Private Class Nodo
        Public Fila As DataRow
        Public Nivel As Integer
        Public Hijos As New List(Of Nodo)
    End Class

    Public Shared Function Preparar(datos As DataTable, config As ConfiguracionInformeNuevo) As DataTable
        ' Clone copies only the schema, so rows can be added back in the new order.
        Dim salida = datos.Clone()
        Dim grupos = config.Columnas _
            .Select(Function(c, i) New With {.Columna = c, .Nombre = "C" & i.ToString(CultureInfo.InvariantCulture)}) _
            .Where(Function(c) c.Columna.NivelGrupo > 0) _
            .OrderBy(Function(c) c.Columna.NivelGrupo) _
            .Select(Function(c) c.Nombre) _
            .ToArray()

        Dim raiz As New List(Of Nodo)
        For Each fila As DataRow In datos.Rows
            Dim tipo = Convert.ToString(fila("TipoFila"))
            ' Total rows are imported at once, so they end up before every other row in the
            ' output.
            If tipo = "Total" Then
                salida.ImportRow(fila)
                Continue For
            End If

            Dim nivel = grupos.Length + If(tipo = "Detalle", 1, 0)
            Dim elemento As New Nodo With {.Fila = fila, .Nivel = nivel}

            If tipo = "Subtotal" Then
                Dim etiqueta = Convert.ToString(fila("Etiqueta"))
                ' The level is the number after the last space of the label, so "Subtotal nivel 2"
                ' gives 2. A failed parse falls back to the group count.
                If Not Integer.TryParse(etiqueta.Substring(etiqueta.LastIndexOf(" "c) + 1), nivel) Then
                    nivel = grupos.Length
                End If
                elemento.Nivel = nivel

                ' A subtotal follows its rows in the input, so it adopts the trailing run of
                ' deeper nodes as its children. Example with two groups: D1 and D2 at level 3,
                ' followed by "Subtotal nivel 2", give a level-2 node holding D1 and D2. A later
                ' "Subtotal nivel 1" then absorbs the level-2 nodes before it.
                Dim inicio = raiz.Count
                While inicio > 0 AndAlso raiz(inicio - 1).Nivel > nivel
                    inicio -= 1
                End While
                elemento.Hijos.AddRange(raiz.Skip(inicio))
                raiz.RemoveRange(inicio, raiz.Count - inicio)
            End If

            raiz.Add(elemento)
        Next

        ' anterior carries the last written source row across the whole depth-first walk,
        ' including the recursion.
        Dim anterior As DataRow = Nothing
        For Each elemento In raiz
            AgregarNodo(salida, elemento, grupos, config.Subtotales, anterior)
        Next

        Return salida
    End Function

    ''' <summary>
    ''' Writes the node before its children, so subtotals appear above their detail rows.
    ''' </summary>
    Private Shared Sub AgregarNodo(salida As DataTable, elemento As Nodo, grupos As String(), subtotales As Boolean, ByRef anterior As DataRow)
        salida.ImportRow(elemento.Fila)
        ' ImportRow appends at the end, so the last row is the copy just added. Blanking edits
        ' that copy and leaves the source row untouched.
        Dim fila = salida.Rows(salida.Rows.Count - 1)
        Dim esSubtotal = Convert.ToString(elemento.Fila("TipoFila")) = "Subtotal"
        Dim repetido = anterior IsNot Nothing

        For i = 0 To grupos.Length - 1
            ' With subtotals, a row keeps only the group column of its own level, so a level-2
            ' subtotal keeps only the second group column. Detail rows have a level above the
            ' group count, so they keep none.
            If esSubtotal OrElse subtotales Then
                If i <> elemento.Nivel - 1 Then fila(grupos(i)) = DBNull.Value
            Else
                ' Without subtotals, repeated values are blanked only along an unbroken leading
                ' run of equal columns. With groups C0 to C2, a previous row (A,X,1) and a current
                ' row (A,Y,2) blank only C0. The last group column is never blanked, and the
                ' comparison uses the unblanked source rows.
                repetido = repetido AndAlso Object.Equals(anterior(grupos(i)), elemento.Fila(grupos(i)))
                If repetido AndAlso i < grupos.Length - 1 Then fila(grupos(i)) = DBNull.Value
            End If
        Next

        anterior = elemento.Fila
        For Each hijo In elemento.Hijos
            AgregarNodo(salida, hijo, grupos, subtotales, anterior)
        Next
    End Sub

    ''' <summary>
    ''' Builds the shared cell style. fondo may be a color name or an expression starting with "=",
    ''' and cabecera switches the text to white.
    ''' </summary>
    Private Shared Function Estilo(ns As XNamespace, alineacion As String, fondo As String, Optional cabecera As Boolean = False) As XElement
        Return New XElement(ns + "Style",
            New XElement(ns + "FontFamily", "Arial"),
            New XElement(ns + "FontSize", "9pt"),
            New XElement(ns + "TextAlign", alineacion),
            New XElement(ns + "VerticalAlign", "Middle"),
            New XElement(ns + "Color", If(cabecera, "White", "Black")),
            New XElement(ns + "BackgroundColor", fondo),
            New XElement(ns + "BorderStyle", New XElement(ns + "Default", "Solid")),
            New XElement(ns + "BorderColor", New XElement(ns + "Default", "Black")),
            New XElement(ns + "BorderWidth", New XElement(ns + "Default", "0.4pt")),
            New XElement(ns + "PaddingLeft", "2pt"),
            New XElement(ns + "PaddingRight", "2pt"),
            New XElement(ns + "PaddingTop", "1pt"),
            New XElement(ns + "PaddingBottom", "1pt")
        )
    End Function

    ''' <summary>
    ''' Wraps a textbox in a table cell, and writes ColSpan only for spans above one. Every caller
    ''' here prefixes the name with the page, so names stay distinct across the page tables.
    ''' </summary>
    Private Shared Function Celda(ns As XNamespace, nombre As String, valor As String, estilo As XElement, Optional columnas As Integer = 1) As XElement
        Dim resultado As New XElement(ns + "TableCell", New XElement(ns + "ReportItems",
            New XElement(ns + "Textbox", New XAttribute("Name", nombre), New XElement(ns + "CanGrow", True), New XElement(ns + "Value", valor), estilo)
        ))
        If columnas > 1 Then resultado.Add(New XElement(ns + "ColSpan", columnas))
        Return resultado
    End Function

    ''' <summary>
    ''' Turns text into an expression that evaluates to that string, doubling any embedded quotes:
    ''' He said "hi" becomes ="He said ""hi""". Nothing yields the expression for an empty string.
    ''' </summary>
    Private Shared Function Literal(texto As String) As String
        Return "=""" & If(texto, "").Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Builds an expression for a row's level. Non-subtotal rows get the group count, and "Subtotal
    ''' nivel i" gets i. With three groups: Switch(Fields!TipoFila.Value &lt;&gt; "Subtotal", 3,
    ''' Fields!Etiqueta.Value = "Subtotal nivel 1", 1, Fields!Etiqueta.Value = "Subtotal nivel 2",
    ''' 2, True, 3). Here detail rows share the deepest level with the last subtotal.
    ''' </summary>
    Private Shared Function NivelFila(numeroGrupos As Integer) As String
        Dim partes As New List(Of String) From {
            "Fields!TipoFila.Value <> ""Subtotal""",
            numeroGrupos.ToString(CultureInfo.InvariantCulture)
        }
        For i = 1 To numeroGrupos - 1
            partes.Add("Fields!Etiqueta.Value = ""Subtotal nivel " & i.ToString(CultureInfo.InvariantCulture) & """")
            partes.Add(i.ToString(CultureInfo.InvariantCulture))
        Next
        partes.Add("True")
        partes.Add(numeroGrupos.ToString(CultureInfo.InvariantCulture))
        Return "Switch(" & String.Join(", ", partes) & ")"
    End Function

    ''' <summary>
    ''' Maps levels 1 up to the group count minus one, capped at the four listed colors, to
    ''' backgrounds; every other level gets White. nivel is the whole level expression, inlined in
    ''' each comparison. With three groups, levels 1 and 2 get the first two colors.
    ''' </summary>
    Private Shared Function FondoFila(numeroGrupos As Integer, nivel As String) As String
        Dim colores As String() = {"#6e9eca", "Silver", "#DCE6F1", "#E6E0EC"}
        Dim partes As New List(Of String)
        For i = 1 To Math.Min(numeroGrupos - 1, colores.Length)
            partes.Add(nivel & " = " & i.ToString(CultureInfo.InvariantCulture))
            partes.Add("""" & colores(i - 1) & """")
        Next
        partes.Add("True")
        partes.Add("""White""")
        Return "Switch(" & String.Join(", ", partes) & ")"
    End Function

    ''' <summary>
    ''' Genera una definición RDL paginada. Cada página repite la cabecera y reparte
    ''' las leyes por columnas, evitando columnas imposibles de leer o desbordamientos.
    ''' </summary>
    Public Shared Function Definicion(datos As DataTable, config As ConfiguracionInformeNuevo) As String
        Dim ns As XNamespace = "http://schemas.microsoft.com/sqlserver/reporting/2005/01/reportdefinition"
        ' Starts from the standard definition so that its data source, dataset and page settings
        ' are reused. Only the body items are replaced.
        Dim rdl = XDocument.Parse(SalidaInformeNuevo.Definicion(datos, config))
        Dim body = rdl.Root.Element(ns + "Body")
        Dim items = body.Element(ns + "ReportItems")
        items.RemoveNodes()

        Dim grupos As New List(Of String)
        Dim leyes As New List(Of String)
        For i = 0 To config.Columnas.Count - 1
            Dim columna = "C" & i.ToString(CultureInfo.InvariantCulture)
            If config.Columnas(i).NivelGrupo > 0 Then grupos.Add(columna) Else leyes.Add(columna)
        Next
        ' Sorts the groups by NivelGrupo, reading the column index back from the C-prefixed name.
        grupos = grupos.OrderBy(Function(c) config.Columnas(Integer.Parse(c.Substring(1), CultureInfo.InvariantCulture)).NivelGrupo).ToList()
        ' Group columns and the optional measure columns repeat on every page; only the grade
        ' columns are split across pages.
        Dim columnasCabecera As New List(Of String)(grupos)
        If config.MostrarVolumen Then columnasCabecera.Add("Volumen")
        If config.MostrarPeso Then columnasCabecera.Add("Peso")

        ' The usable width is the page width less 2.1 cm, and each column is budgeted about 2 cm.
        ' Example: a 29.7 cm page gives 27.6 cm and room for 13 columns. With three repeated
        ' columns that leaves 10 grades per page, so 25 grades need 3 pages. Each page gets at
        ' least one grade, even when the repeated columns fill the width.
        Dim anchoUtil = config.AnchoPagina - 2.1D
        Dim cm As Func(Of Decimal, String) = Function(v) v.ToString("0.###", CultureInfo.InvariantCulture) & "cm"
        Dim leyesPorPagina = Math.Max(1, CInt(Math.Floor(anchoUtil / 2D)) - columnasCabecera.Count)
        Dim paginasHorizontales = Math.Max(1, CInt(Math.Ceiling(leyes.Count / leyesPorPagina)))
        Dim expresionNivel = NivelFila(grupos.Count)
        ' Without subtotals, every data cell is White.
        Dim expresionFondo = If(config.Subtotales, FondoFila(grupos.Count, expresionNivel), """White""")

        For pagina = 0 To paginasHorizontales - 1
            Dim columnas() As String = columnasCabecera.Concat(leyes.Skip(pagina * leyesPorPagina).Take(leyesPorPagina)).ToArray()
            Dim prefijo = "P" & pagina.ToString(CultureInfo.InvariantCulture) & "_"
            Dim columnasXml As New XElement(ns + "TableColumns")
            Dim cabecera As New XElement(ns + "TableCells")
            Dim titulos As New XElement(ns + "TableCells")
            Dim detalle As New XElement(ns + "TableCells")

            ' Relative widths are 0.9 for the first group, 1.5 for other groups, 1.4 for Peso and
            ' Volumen and 1.1 for grades. These are scaled to the usable width and truncated to
            ' thousandths. Example: C0, C1, Peso and two grades sum to 6.0, so C0 gets 27.6 × 0.9
            ' / 6 = 4.14 cm.
            Dim proporcion = columnas.Select(Function(c) If(grupos.Contains(c), If(c = grupos.First(), 0.9D, 1.5D), If(c = "Peso" OrElse c = "Volumen", 1.4D, 1.1D))).ToArray()
            Dim sumaProporcion = proporcion.Sum()
            ' The totals row puts borderless blanks under all group columns but the last, and the
            ' Total label under the last one. This lines up the grade totals with their columns.
            For indice = 0 To grupos.Count - 2
                Dim fondo = Estilo(ns, "Left", "White", False)
                fondo.Element(ns + "BorderStyle").Element(ns + "Default").Value = "None"
                cabecera.Add(Celda(ns, prefijo & "TotalVacio" & indice.ToString(), Literal(""), fondo))
            Next
            If grupos.Count > 0 Then cabecera.Add(Celda(ns, prefijo & "TotalEtiqueta", Literal("Total ="), Estilo(ns, "Right", "SteelBlue", True)))

            For c = 0 To columnas.Length - 1
                Dim col = datos.Columns(columnas(c))
                Dim esGrupo = grupos.Contains(col.ColumnName)
                columnasXml.Add(New XElement(ns + "TableColumn", New XElement(ns + "Width", cm(Math.Floor(anchoUtil * proporcion(c) / sumaProporcion * 1000D) / 1000D))))
                titulos.Add(Celda(ns, prefijo & "H" & c.ToString(), Literal(IdiomaInformes.TituloMedida(config, col.ColumnName, col.Caption)), Estilo(ns, If(esGrupo, "Left", "Right"), "SteelBlue", True)))

                Dim estiloDato = Estilo(ns, If(esGrupo, "Left", "Right"), "=" & expresionFondo, False)
                If esGrupo AndAlso config.Subtotales Then
                    Dim nivelColumna = (grupos.IndexOf(col.ColumnName) + 1).ToString(CultureInfo.InvariantCulture)
                    ' Group columns draw a nested frame. When a row is deeper than the column's
                    ' level, that cell stays white with no top or bottom border. The left edge is
                    ' drawn only on the row's own level, and only the last group column gets a
                    ' right border.
                    estiloDato.Element(ns + "BackgroundColor").Value = "=IIF(" & expresionNivel & " > " & nivelColumna & ", ""White"", " & expresionFondo & ")"
                    Dim borderStyle = estiloDato.Element(ns + "BorderStyle")
                    borderStyle.Element(ns + "Default").Value = "None"
                    Dim marcoLateral = "=IIF(" & expresionNivel & " > " & nivelColumna & ", ""None"", ""Solid"")"
                    borderStyle.Add(New XElement(ns + "Top", marcoLateral), New XElement(ns + "Bottom", marcoLateral),
                                   New XElement(ns + "Left", "=IIF(" & expresionNivel & " = " & nivelColumna & ", ""Solid"", ""None"")"),
                                   New XElement(ns + "Right", If(grupos.IndexOf(col.ColumnName) = grupos.Count - 1, "Solid", "None")))
                End If
                If MotorInformeNuevo.EsNumerico(col.DataType) Then
                    ' Group values show up to 15 decimals. Other numeric columns use the Decimales
                    ' extended property, or 2 when it is absent.
                    estiloDato.Add(New XElement(ns + "Format", If(esGrupo, "0.###############", "N" & Convert.ToString(If(col.ExtendedProperties("Decimales"), 2), CultureInfo.InvariantCulture))))
                End If
                detalle.Add(Celda(ns, prefijo & "D" & c.ToString(), "=Fields!" & col.ColumnName & ".Value", estiloDato))

                If Not esGrupo Then
                    Dim totalColumna = Estilo(ns, "Right", "WhiteSmoke", False)
                    totalColumna.Add(New XElement(ns + "Format", "N" & Convert.ToString(If(col.ExtendedProperties("Decimales"), 2), CultureInfo.InvariantCulture)))
                    ' Each total comes from the Total row through a Max scoped to the Informe
                    ' dataset. The table filter below keeps Total rows out of the detail section.
                    cabecera.Add(Celda(ns, prefijo & "T" & c.ToString(), "=Max(IIF(Fields!TipoFila.Value = ""Total"", Fields!" & col.ColumnName & ".Value, Nothing), ""Informe"")", totalColumna))
                End If
            Next

            ' With several pages, the title adds the grade range. Example: page index 2, with 25
            ' grades at 10 per page, reads 21-25 / 25.
            Dim tituloPagina = config.Titulo & If(paginasHorizontales > 1, " · " & IdiomaInformes.Texto(config, "Leyes", "Grades") & " " & (pagina * leyesPorPagina + 1).ToString() & "-" & Math.Min(leyes.Count, (pagina + 1) * leyesPorPagina).ToString() & " / " & leyes.Count.ToString(), "")
            Dim estiloTitulo = New XElement(ns + "Style",
                            New XElement(ns + "FontFamily", "Arial"), New XElement(ns + "FontSize", "14pt"), New XElement(ns + "FontWeight", "Bold"), New XElement(ns + "Color", "SteelBlue"), New XElement(ns + "VerticalAlign", "Middle"),
                            New XElement(ns + "BorderStyle", New XElement(ns + "Bottom", "Solid")))
            Dim filaTitulo As New XElement(ns + "TableCells")
            ' The title spans every column but the last, which carries the mark. A one-column
            ' table gets only the title.
            If columnas.Length > 1 Then
                filaTitulo.Add(Celda(ns, prefijo & "Titulo", Literal(tituloPagina), estiloTitulo, columnas.Length - 1))

                Dim estiloMarca = New XElement(ns + "Style",
                    New XElement(ns + "FontFamily", "Arial"), New XElement(ns + "FontSize", "6pt"),
                    New XElement(ns + "FontStyle", "Italic"), New XElement(ns + "Color", "Navy"),
                    New XElement(ns + "TextAlign", "Right"), New XElement(ns + "VerticalAlign", "Bottom"),
                    New XElement(ns + "PaddingRight", "2pt"), New XElement(ns + "PaddingBottom", "2pt"),
                    New XElement(ns + "BorderStyle", New XElement(ns + "Bottom", "Solid")))
                filaTitulo.Add(Celda(ns, prefijo & "MarcaQuavaRex", Literal("QuavaRex"), estiloMarca, 1))
            Else
                filaTitulo.Add(Celda(ns, prefijo & "Titulo", Literal(tituloPagina), estiloTitulo, 1))
            End If
            ' Each page's table sits 3 cm below the previous one, and the three header rows repeat
            ' on each new page.
            Dim table As New XElement(ns + "Table", New XAttribute("Name", prefijo & "Tabla"),
                New XElement(ns + "DataSetName", "Informe"),
                New XElement(ns + "Top", cm(pagina * 3D)), New XElement(ns + "Left", "0cm"),
                columnasXml,
                New XElement(ns + "Header", New XElement(ns + "TableRows",
                    New XElement(ns + "TableRow", filaTitulo, New XElement(ns + "Height", "0.8cm")),
                    New XElement(ns + "TableRow", cabecera, New XElement(ns + "Height", "0.5cm")),
                    New XElement(ns + "TableRow", titulos, New XElement(ns + "Height", "0.5cm"))),
                    New XElement(ns + "RepeatOnNewPage", True)),
                New XElement(ns + "Details", New XElement(ns + "TableRows", New XElement(ns + "TableRow", detalle, New XElement(ns + "Height", "0.5cm")))),
                New XElement(ns + "Filters", New XElement(ns + "Filter",
                    New XElement(ns + "FilterExpression", "=Fields!TipoFila.Value"),
                    New XElement(ns + "Operator", "NotEqual"),
                    New XElement(ns + "FilterValues", New XElement(ns + "FilterValue", "Total")))))
            ' Tables after the first start on a new page.
            If pagina > 0 Then table.Add(New XElement(ns + "PageBreakAtStart", True))
            items.Add(table)
        Next

        ' The body height covers the stacked 3 cm slot of each table.
        body.Element(ns + "Height").Value = cm(paginasHorizontales * 3D)
        Return rdl.ToString()
    End Function
End Class
