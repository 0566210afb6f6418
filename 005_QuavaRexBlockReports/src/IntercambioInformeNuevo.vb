' Builds the compact classic exchange table from a report configuration and serializes it as JSON
' or CSV. TablaClasica copies the configuration, forces a weight-and-volume matrix without
' subtotals or detail, and runs MotorInformeNuevo.Calcular on it. It keeps one output row per
' group row, or the total row when no column is grouped. Weight comes from the matrix, while
' volume is recomputed from the source rows that match each group. JsonClasico and CsvClasico
' differ only in the names of the measure columns and in the output encoding.
Imports System.Data
Imports System.Globalization
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Construye el formato clásico de intercambio y las exportaciones compartidas.
''' </summary>
Public NotInheritable Class IntercambioInformeNuevo
    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Traduce la matriz calculada a la tabla compacta usada históricamente.
    ''' </summary>
    Public Shared Function TablaClasica(datos As DataTable, config As ConfiguracionInformeNuevo, json As Boolean) As DataTable
        ' Working on a copy leaves the caller's configuration unchanged while the flags below are
        ' forced.
        Dim cfg = PlantillasInformeNuevo.Copiar(config)
        cfg.Subtotales = False
        cfg.MostrarDetalle = False
        cfg.MostrarPeso = True
        cfg.MostrarVolumen = True
        Dim matriz = MotorInformeNuevo.Calcular(datos, cfg)
        Dim gruposActivos = cfg.Columnas.Select(Function(c, i) New With {.Columna = c, .Indice = i}).Where(Function(c) c.Columna.NivelGrupo > 0).ToList()
        Dim resultado As New DataTable("Intercambio")
        For Each grupo In gruposActivos
            ' Group columns take the data type of their source column, so datos must contain every
            ' grouped field.
            resultado.Columns.Add(grupo.Columna.Campo, datos.Columns(grupo.Columna.Campo).DataType)
        Next

        ' JSON output names the measures M3 and TM, while CSV output names them Volumen and Peso.
        resultado.Columns.Add(If(json, "M3", "Volumen"), GetType(Decimal))
        resultado.Columns.Add(If(json, "TM", "Peso"), GetType(Decimal))

        Dim detalles = cfg.Columnas.Select(Function(c, i) New With {.Columna = c, .Indice = i}).Where(Function(c) c.Columna.NivelGrupo = 0).ToList()
        For Each detalle In detalles
            Dim titulo = If(String.IsNullOrWhiteSpace(detalle.Columna.Titulo), detalle.Columna.Campo, detalle.Columna.Titulo)
            ' Each title is checked against every column already added, so a detail title equal to
            ' a group field or to a measure column name also throws.
            If resultado.Columns.Contains(titulo) Then
                Throw New ArgumentException("El formato clásico necesita títulos de columna únicos: " & titulo)
            End If
            resultado.Columns.Add(titulo, matriz.Columns("C" & detalle.Indice.ToString()).DataType)
        Next

        For Each filaMatriz As DataRow In matriz.Rows
            Dim tipo = Convert.ToString(filaMatriz("TipoFila"))
            ' Only Grupo rows are kept, and a Total row is kept only when there are no group
            ' columns, so the total then stands for the whole data set.
            If tipo <> "Grupo" AndAlso (gruposActivos.Count <> 0 OrElse tipo <> "Total") Then
                Continue For
            End If

            Dim fila = resultado.NewRow()
            For Each grupo In gruposActivos
                fila(grupo.Columna.Campo) = filaMatriz("C" & grupo.Indice.ToString())
            Next

            ' With no group columns, All is true for every row, so the total row sums volume over
            ' all of datos.
            Dim registros = datos.Rows.Cast(Of DataRow)().Where(Function(r) gruposActivos.All(Function(g) Object.Equals(r(g.Columna.Campo), filaMatriz("C" & g.Indice.ToString())))).ToList()
            Dim hayDatosVolumen As Boolean = False
            Dim AcumuladoVolumen As Decimal = 0D
            For Each registro In registros
                ' Rows with null or zero weight add no volume, and rows with a null factor or
                ' block volume are skipped when that field is used.
                If Not IsDBNull(registro(cfg.CampoPeso)) AndAlso Convert.ToDecimal(registro(cfg.CampoPeso), CultureInfo.InvariantCulture) <> 0D Then
                    If (Not cfg.UsarFactor OrElse Not IsDBNull(registro(cfg.CampoFactor))) AndAlso (cfg.CampoVolumenBloque = "" OrElse Not IsDBNull(registro(cfg.CampoVolumenBloque))) Then
                        Dim volBloque = If(cfg.CampoVolumenBloque = "", cfg.VolumenBloque, Convert.ToDecimal(registro(cfg.CampoVolumenBloque), CultureInfo.InvariantCulture))
                        ' For example, a block volume of 10 with a factor of 1.25 adds 12.5.
                        ' Without UsarFactor, the factor is taken as 1.
                        AcumuladoVolumen += volBloque * If(cfg.UsarFactor, Convert.ToDecimal(registro(cfg.CampoFactor), CultureInfo.InvariantCulture), 1D)
                        hayDatosVolumen = True
                    End If
                End If
            Next
            ' The sum is rounded to whole units half to even, so 12.5 becomes 12. A group with no
            ' usable rows gets null rather than zero.
            fila(If(json, "M3", "Volumen")) = If(hayDatosVolumen, CObj(Math.Round(AcumuladoVolumen, 0, MidpointRounding.ToEven)), DBNull.Value)
            fila(If(json, "TM", "Peso")) = Redondear(filaMatriz("Peso"), 0)

            For Each detalle In detalles
                Dim titulo = If(String.IsNullOrWhiteSpace(detalle.Columna.Titulo), detalle.Columna.Campo, detalle.Columna.Titulo)
                Dim valor = filaMatriz("C" & detalle.Indice.ToString())
                ' Non-numeric detail values are copied unchanged, and numeric ones are rounded to
                ' the column's Decimales.
                fila(titulo) = If(MotorInformeNuevo.EsNumerico(resultado.Columns(titulo).DataType), Redondear(valor, detalle.Columna.Decimales), valor)
            Next
            resultado.Rows.Add(fila)
        Next

        Return resultado
    End Function

    Private Shared Function Redondear(valor As Object, decimales As Integer) As Object
        If IsDBNull(valor) Then Return DBNull.Value
        ' Rounding is half to even, so 2.345 at two decimals gives 2.34 and 2.355 gives 2.36.
        Return Math.Round(Convert.ToDecimal(valor, CultureInfo.InvariantCulture), decimales, MidpointRounding.ToEven)
    End Function

    Public Shared Function JsonClasico(datos As DataTable, config As ConfiguracionInformeNuevo) As String
        Return JsonConvert.SerializeObject(TablaClasica(datos, config, True), Formatting.Indented)
    End Function

    Public Shared Function CsvClasico(datos As DataTable, config As ConfiguracionInformeNuevo) As String
        Dim tabla = TablaClasica(datos, config, False)
        Dim texto As New StringBuilder()
        ' The header holds the column names, and every header and value is quoted.
        texto.AppendLine(String.Join(",", tabla.Columns.Cast(Of DataColumn)().Select(Function(c) Escapar(c.ColumnName))))
        For Each fila As DataRow In tabla.Rows
            ' Null cells become an empty quoted field, and values are formatted with the invariant
            ' culture, so decimals use a dot.
            texto.AppendLine(String.Join(",", tabla.Columns.Cast(Of DataColumn)().Select(Function(c) Escapar(If(IsDBNull(fila(c)), "", Convert.ToString(fila(c), CultureInfo.InvariantCulture))))))
        Next
        Return texto.ToString()
    End Function

    Private Shared Function Escapar(valor As String) As String
        ' Embedded quotes are doubled, so a"b becomes "a""b".
        Return """" & valor.Replace("""", """""") & """"
    End Function
End Class
