' Turns a DataTable of source rows into a report table of labelled rows: detail lines, group
' lines, subtotals and a grand total, each tagged with a row type. Calcular first runs Validar
' with the data table itself as the schema, sorts the rows by the grouping columns, then hands
' them to AgregarGrupos. AgregarGrupos recurses one grouping level per call and calls AgregarFila
' to aggregate each slice of rows into one output row. A dictionary of current group values is
' shared across that recursion, so each level sets its key before descending and removes it
' afterwards. Weights come from Peso, optionally multiplied by a factor field, and feed the weight
' column, weighted means and the factor-scaled volume.
Imports System.ComponentModel
Imports System.Globalization

Public NotInheritable Class MotorInformeNuevo
    ''' <summary>
    ''' Validar rejects any column whose Agregacion is not one of these exact strings, and
    ''' AgregarFila branches on the same literals.
    ''' </summary>
    Public Shared ReadOnly Agregaciones() As String = {"Ninguna", "Suma", "Media", "Media ponderada", "Mínimo", "Máximo", "Recuento"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws on the first broken rule. Field existence and numeric type are checked only when a
    ''' schema is passed; otherwise only ranges and group structure are checked.
    ''' </summary>
    Public Shared Sub Validar(config As ConfiguracionInformeNuevo, Optional esquema As DataTable = Nothing)
        If config Is Nothing OrElse config.Columnas Is Nothing OrElse config.Filtros Is Nothing OrElse config.Conexion Is Nothing Then Throw New ArgumentException("Configuración incompleta.")
        If Not {"MDB", "MDBFREE", "PostgreSQL", "MariaDB"}.Contains(config.Origen) Then Throw New InvalidOperationException("Origen desconocido.")
        If config.Conexion.Puerto < 1 OrElse config.Conexion.Puerto > 65535 OrElse config.Conexion.TiempoEspera < 1 Then Throw New ArgumentException("Puerto o tiempo de espera inválido.")

        Dim niveles As New HashSet(Of Integer)()
        Dim camposGrupo As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each c In config.Columnas
            If c Is Nothing OrElse String.IsNullOrWhiteSpace(c.Campo) Then Throw New InvalidOperationException("Cada columna necesita un campo.")
            If c.Decimales < 0 OrElse c.Decimales > 10 OrElse c.NivelGrupo < 0 Then Throw New InvalidOperationException("Decimales o grupo fuera de rango.")
            If Not Agregaciones.Contains(c.Agregacion) Then Throw New InvalidOperationException("Agregación desconocida.")
            ' Grouping columns need their own level and field and no aggregation, because their
            ' value comes from the group key.
            If c.NivelGrupo > 0 Then
                If Not niveles.Add(c.NivelGrupo) OrElse Not camposGrupo.Add(c.Campo) Then Throw New InvalidOperationException("Cada nivel y campo de grupo debe ser único.")
                If c.Agregacion <> "Ninguna" Then Throw New ArgumentException("Las columnas de agrupación deben usar agregación Ninguna.")
            End If
            ' Group, Ninguna and Recuento columns only need to exist; every other aggregation must
            ' read a numeric field.
            If esquema IsNot Nothing Then ExigirCampo(esquema, c.Campo, c.NivelGrupo = 0 AndAlso c.Agregacion <> "Ninguna" AndAlso c.Agregacion <> "Recuento")
        Next
        ' Levels here are unique and positive, so the largest equals the count only when they are
        ' exactly 1..n; levels {1, 3} give max 3 against count 2 and fail.
        If niveles.Count > 0 AndAlso niveles.Max() <> niveles.Count Then Throw New InvalidOperationException("Los niveles de grupo deben ser consecutivos desde 1.")
        ' With no per-row volume field, each row counts as one block of VolumenBloque, so that
        ' value must be positive.
        If config.MostrarVolumen AndAlso config.CampoVolumenBloque = "" AndAlso config.VolumenBloque <= 0 Then Throw New ArgumentException("Indica el volumen positivo de un bloque.")
        If config.AnchoPagina < 10 OrElse config.AnchoPagina > 200 OrElse config.AltoPagina < 10 OrElse config.AltoPagina > 200 Then Throw New ArgumentException("El tamaño de página debe estar entre 10 y 200 cm.")

        If esquema IsNot Nothing Then
            If config.CampoVolumenBloque <> "" Then ExigirCampo(esquema, config.CampoVolumenBloque, True)
            If config.Columnas.Count = 0 Then Throw New ArgumentException("Añade al menos una columna.")
            ' Weight fields are checked only when something reads them: the weight column, the
            ' factor, or any weighted-mean column.
            If Not config.MostrarPeso AndAlso Not config.UsarFactor AndAlso Not config.Columnas.Any(Function(c) c.Agregacion = "Media ponderada") Then Exit Sub
            ExigirCampo(esquema, config.CampoPeso, True)
            If config.UsarFactor Then ExigirCampo(esquema, config.CampoFactor, True)
        End If
    End Sub

    Private Shared Sub ExigirCampo(esquema As DataTable, campo As String, numerico As Boolean)
        If Not esquema.Columns.Contains(campo) Then Throw New ArgumentException("No existe el campo «" & campo & "» en la tabla seleccionada.")
        If numerico AndAlso Not EsNumerico(esquema.Columns(campo).DataType) Then Throw New ArgumentException("El campo «" & campo & "» debe ser numérico.")
    End Sub

    ''' <summary>
    ''' Only the built-in integral and floating types count; Boolean, String and DateTime fields
    ''' fail the numeric check.
    ''' </summary>
    Public Shared Function EsNumerico(tipo As Type) As Boolean
        Return {GetType(Byte), GetType(SByte), GetType(Short), GetType(UShort), GetType(Integer), GetType(UInteger), GetType(Long), GetType(ULong), GetType(Single), GetType(Double), GetType(Decimal)}.Contains(tipo)
    End Function

    ''' <summary>
    ''' Uses the invariant culture, so string values parse with a dot as decimal separator whatever
    ''' the report language.
    ''' </summary>
    Private Shared Function Numero(valor As Object) As Decimal
        Return Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns DBNull when there is no weight field, or the weight or (with UsarFactor) the factor
    ''' is null; weight 2.5 with factor 1.2 gives 3.0.
    ''' </summary>
    Private Shared Function Peso(fila As DataRow, config As ConfiguracionInformeNuevo) As Object
        If config.CampoPeso = "" OrElse IsDBNull(fila(config.CampoPeso)) Then Return DBNull.Value
        Dim valor As Decimal = Numero(fila(config.CampoPeso))
        If Not config.UsarFactor Then Return valor
        If IsDBNull(fila(config.CampoFactor)) Then Return DBNull.Value
        Return valor * Numero(fila(config.CampoFactor))
    End Function

    Public Shared Function Calcular(datos As DataTable, config As ConfiguracionInformeNuevo) As DataTable
        ' Passing the data table as the schema makes the configured fields exist before the code
        ' below indexes columns and rows by name.
        Validar(config, datos)
        Dim salida As New DataTable("Informe")
        salida.ExtendedProperties("InformeGenerico") = True
        salida.Locale = IdiomaInformes.Cultura(config)
        salida.Columns.Add("Etiqueta", GetType(String)).Caption = "Grupo / total"
        For i As Integer = 0 To config.Columnas.Count - 1
            Dim c = config.Columnas(i)
            ' Group and Ninguna columns keep the source type since they copy raw values; every
            ' aggregate, Recuento included, is stored as Decimal.
            Dim tipoColumna As Type = If(c.NivelGrupo > 0 OrElse c.Agregacion = "Ninguna", datos.Columns(c.Campo).DataType, GetType(Decimal))
            ' Output columns are named C0, C1... by position so source names cannot clash;
            ' AgregarFila writes by the same index.
            Dim columna = salida.Columns.Add("C" & i.ToString(CultureInfo.InvariantCulture), tipoColumna)
            columna.Caption = If(String.IsNullOrWhiteSpace(c.Titulo), c.Campo, c.Titulo)
            columna.ExtendedProperties("Decimales") = c.Decimales
        Next
        If config.MostrarPeso Then
            salida.Columns.Add("Peso", GetType(Decimal)).Caption = IdiomaInformes.TituloMedida(config, "Peso", "")
            salida.Columns("Peso").ExtendedProperties("Decimales") = 2
        End If
        If config.MostrarVolumen Then
            salida.Columns.Add("Volumen", GetType(Decimal)).Caption = IdiomaInformes.TituloMedida(config, "Volumen", "")
            salida.Columns("Volumen").ExtendedProperties("Decimales") = 2
        End If
        salida.Columns.Add("TipoFila", GetType(String))

        Dim grupos = config.Columnas.Where(Function(c) c.NivelGrupo > 0).OrderBy(Function(c) c.NivelGrupo).ToList()
        ' Puts DBNull before any value, compares strings with the source table's locale and case
        ' sensitivity, and uses IComparable for the rest, so values in one field must be mutually
        ' comparable.
        Dim comparador = Comparer(Of Object).Create(Function(a, b)
                                                        If IsDBNull(a) Then Return If(IsDBNull(b), 0, -1)
                                                        If IsDBNull(b) Then Return 1
                                                        If TypeOf a Is String Then Return StringComparer.Create(datos.Locale, Not datos.CaseSensitive).Compare(CStr(a), CStr(b))
                                                        Return DirectCast(a, IComparable).CompareTo(b)
                                                    End Function)
        Dim ordenadas As IOrderedEnumerable(Of DataRow) = Nothing
        ' Level 1 becomes the primary key and each next level a ThenBy, so rows of the same group
        ' end up contiguous.
        For Each grupo In grupos
            Dim campo = grupo.Campo
            If ordenadas Is Nothing Then
                ordenadas = If(grupo.Descendente, datos.Rows.Cast(Of DataRow).OrderByDescending(Function(r) r(campo), comparador), datos.Rows.Cast(Of DataRow).OrderBy(Function(r) r(campo), comparador))
            Else
                ordenadas = If(grupo.Descendente, ordenadas.ThenByDescending(Function(r) r(campo), comparador), ordenadas.ThenBy(Function(r) r(campo), comparador))
            End If
        Next
        Dim filas = If(ordenadas Is Nothing, datos.Rows.Cast(Of DataRow)().ToList(), ordenadas.ToList())

        If grupos.Count > 0 Then
            ' The dictionary ignores case for field names, matching Validar's uniqueness check on
            ' group fields.
            AgregarGrupos(salida, filas, config, grupos, 0, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
        ElseIf config.MostrarDetalle Then
            For Each fila In filas
                AgregarFila(salida, New List(Of DataRow) From {fila}, config, New Dictionary(Of String, Object)(), "", "Detalle")
            Next
        End If
        ' The grand total is added in every case, over all rows, with no group values so group
        ' columns stay DBNull.
        AgregarFila(salida, filas, config, New Dictionary(Of String, Object)(), "TOTAL GENERAL", "Total")
        Return salida
    End Function

    Private Shared Sub AgregarGrupos(salida As DataTable, filas As List(Of DataRow), config As ConfiguracionInformeNuevo, grupos As List(Of ColumnaInformeNuevo), nivel As Integer, valores As Dictionary(Of String, Object))
        Dim grupo = grupos(nivel)
        ' GroupBy keeps first-appearance order, so on the sorted rows the groups come out sorted;
        ' keys match by Object equality, not by the sort comparer.
        For Each g In filas.GroupBy(Function(r) r(grupo.Campo))
            valores(grupo.Campo) = g.Key
            Dim trozo As List(Of DataRow) = g.ToList()
            If nivel = grupos.Count - 1 Then
                If config.MostrarDetalle Then
                    For Each fila In trozo
                        AgregarFila(salida, New List(Of DataRow) From {fila}, config, valores, "", "Detalle")
                    Next
                    If config.Subtotales Then AgregarFila(salida, trozo, config, valores, "Subtotal", "Subtotal")
                Else
                    ' Without detail, the deepest level gives one Grupo row per key.
                    AgregarFila(salida, trozo, config, valores, "", "Grupo")
                End If
            Else
                AgregarGrupos(salida, trozo, config, grupos, nivel + 1, valores)
                ' Emitted after the inner levels' rows; with two levels, the outer subtotal is
                ' labelled "Subtotal nivel 1".
                If config.Subtotales Then AgregarFila(salida, trozo, config, valores, "Subtotal nivel " & (nivel + 1).ToString(), "Subtotal")
            End If
            ' Removing the key keeps a finished group's value out of sibling groups and out of the
            ' parent's subtotal, whose inner group columns therefore stay DBNull.
            valores.Remove(grupo.Campo)
        Next
    End Sub

    ''' <summary>
    ''' Aggregates the given rows into one output row; tipo decides how Ninguna columns are filled
    ''' and is copied into TipoFila.
    ''' </summary>
    Private Shared Sub AgregarFila(salida As DataTable, filas As List(Of DataRow), config As ConfiguracionInformeNuevo, grupos As Dictionary(Of String, Object), etiqueta As String, tipo As String)
        Dim r = salida.NewRow()
        r("Etiqueta") = etiqueta
        r("TipoFila") = tipo
        Dim pesos As New List(Of Decimal)()
        ' pesosNullables stays index-aligned with filas, null where a row has no weight, so the
        ' weighted mean pairs each row with its own weight; pesos holds only the non-null ones.
        Dim pesosNullables As New List(Of Decimal?)()
        If config.MostrarPeso OrElse config.UsarFactor OrElse config.Columnas.Any(Function(c) c.Agregacion = "Media ponderada") Then
            For Each fila In filas
                Dim p As Object = Peso(fila, config)
                If IsDBNull(p) Then
                    pesosNullables.Add(Nothing)
                Else
                    Dim valorPeso As Decimal = Numero(p)
                    pesos.Add(valorPeso)
                    pesosNullables.Add(valorPeso)
                End If
            Next
        End If
        ' Zero when weights are not needed or all are null.
        Dim totalPesos As Decimal = pesos.Sum()
        For i As Integer = 0 To config.Columnas.Count - 1
            Dim col = config.Columnas(i)
            Dim valor As Object = DBNull.Value
            If col.NivelGrupo > 0 Then
                If grupos.ContainsKey(col.Campo) Then valor = grupos(col.Campo)
            Else
                ' Non-null values of the field; the weighted mean reads the rows directly instead.
                Dim datos As List(Of Object) = If(col.Agregacion = "Media ponderada", Nothing, filas.Select(Function(f) f(col.Campo)).Where(Function(v) Not IsDBNull(v)).ToList())
                Select Case col.Agregacion
                    Case "Ninguna"
                        If tipo = "Detalle" AndAlso datos.Count > 0 Then valor = datos(0)
                        ' A group row shows a Ninguna value only when every non-null value in the
                        ' group is the same; subtotal and total rows leave it DBNull.
                        If tipo = "Grupo" AndAlso datos.Count > 0 AndAlso datos.Distinct().Count() = 1 Then valor = datos(0)
                    Case "Recuento"
                        ' Counts non-null values, not rows.
                        valor = CDec(datos.Count)
                    Case "Suma", "Media", "Mínimo", "Máximo"
                        If datos.Count > 0 Then
                            Dim nums As List(Of Decimal) = datos.Select(Function(v) Numero(v)).ToList()
                            Select Case col.Agregacion
                                Case "Suma" : valor = nums.Sum()
                                Case "Media" : valor = nums.Average()
                                Case "Mínimo" : valor = nums.Min()
                                Case "Máximo" : valor = nums.Max()
                            End Select
                        End If
                    Case "Media ponderada"
                        ' The divisor is the total of all non-null weights, including rows whose
                        ' field is null; values 10 and 20 with weights 1 and 3 give (10 + 60) / 4
                        ' = 17.5.
                        If totalPesos <> 0 Then
                            Dim suma As Decimal = 0
                            Dim hay As Boolean = False
                            For j As Integer = 0 To filas.Count - 1
                                Dim fila = filas(j)
                                Dim pesoFila As Decimal? = pesosNullables(j)
                                If Not IsDBNull(fila(col.Campo)) AndAlso pesoFila.HasValue Then
                                    suma += Numero(fila(col.Campo)) * pesoFila.Value
                                    hay = True
                                End If
                            Next
                            If hay Then valor = suma / totalPesos
                        End If
                End Select
            End If

            r("C" & i.ToString(CultureInfo.InvariantCulture)) = valor
        Next
        ' Stays DBNull rather than 0 when no row had a usable weight.
        If config.MostrarPeso Then r("Peso") = If(pesos.Count > 0, CObj(totalPesos), DBNull.Value)
        If config.MostrarVolumen Then
            ' Null volume fields count as 0; without a field, 3 rows with VolumenBloque 2 give 6.
            Dim volumenBloques As Decimal = If(config.CampoVolumenBloque = "", filas.Count * config.VolumenBloque, filas.Sum(Function(fila) If(IsDBNull(fila(config.CampoVolumenBloque)), 0D, Numero(fila(config.CampoVolumenBloque)))))
            If config.UsarFactor Then
                ' Raw weights without the factor, so totalPesos / pesoFilas is the weight-averaged
                ' factor; rows of volume 10 with weights 4 and 6 and factors 1.5 and 1 give 20 ×
                ' 12 / 10 = 24. Rows with a null factor count here but not in totalPesos, and a
                ' zero sum leaves Volumen DBNull.
                Dim pesoFilas As Decimal = filas.Where(Function(fila) Not IsDBNull(fila(config.CampoPeso))).Sum(Function(fila) Numero(fila(config.CampoPeso)))
                If pesoFilas <> 0 AndAlso pesos.Count > 0 Then r("Volumen") = volumenBloques * totalPesos / pesoFilas
            Else
                r("Volumen") = volumenBloques
            End If
        End If
        salida.Rows.Add(r)
    End Sub
End Class
