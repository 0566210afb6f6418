Imports System.Data
Imports QuavaRex.BlockReports

Public Class BlockReportEngineTests

    ''' <summary>
    ''' Copies the rows into an array in report order, so each assertion can project one column
    ''' across group, subtotal and total rows by position.
    ''' </summary>
    Private Shared Function Rows(report As DataTable) As DataRow()
        Return report.Rows.Cast(Of DataRow)().ToArray()
    End Function

    <Fact>
    Public Sub GroupsByFieldWithWeightedGradesWeightFactorAndVolume()
        Dim report = MotorInformeNuevo.Calcular(Blocks(), Configuration())

        ' Tonnes times factor: OX 100 + 300, SU 200 × 1.5 = 300. Copper's divisor is every weighed
        ' block, so OX gives 0.5 × 100 / 400. The factor scales volume by weighed over raw tonnes.
        Dim r = Rows(report)
        Assert.Equal({"Grupo", "Grupo", "Total"}, r.Select(Function(x) CStr(x("TipoFila"))))
        Assert.Equal({"OX", "SU"}, r.Take(2).Select(Function(x) CStr(x("C0"))))
        ' Gold weighted by tonnes times factor: OX (1 × 100 + 3 × 300) / 400 = 2.5, SU 2, total
        ' (1000 + 2 × 300) / 700 ≈ 2.285714, rounded to six places because the quotient does not
        ' terminate.
        Assert.Equal({2.5D, 2D, 2.285714D}, r.Select(Function(x) Math.Round(CDec(x("C1")), 6)))
        ' The total row divides the same way: (0.5 × 100 + 1 × 300) / 700 = 0.5.
        Assert.Equal({0.125D, 1D, 0.5D}, r.Select(Function(x) CDec(x("C2"))))
        Assert.Equal({400D, 300D, 700D}, r.Select(Function(x) CDec(x("Peso"))))
        ' SU's 80 becomes 80 × 300 / 200 = 120, while OX's ratio is 400 / 400, so its 40 + 120
        ' stays 160.
        Assert.Equal({160D, 120D, 280D}, r.Select(Function(x) CDec(x("Volumen"))))
        ' Weight and Volume captions follow the configuration's en-US language; the other captions
        ' are the column titles.
        Assert.Equal({"Litología", "Au g/t", "Cu %", "Weight", "Volume"}, {"C0", "C1", "C2", "Peso", "Volumen"}.Select(Function(c) report.Columns(c).Caption))
    End Sub

    <Fact>
    Public Sub NestedGroupsSortDescendingAndCloseEachLevelWithASubtotal()
        Dim config = Configuration(useFactor:=False)
        ' Inserted at index 1, BANCO becomes column C1 and a second group level under LITO, so C1
        ' now holds the bench rather than gold.
        config.Columnas.Insert(1, New ColumnaInformeNuevo With {.Campo = "BANCO", .NivelGrupo = 2, .Descendente = True})
        Dim r = Rows(MotorInformeNuevo.Calcular(Blocks(), config))

        ' Each lithology closes with a subtotal after its bench rows, and Descendente lists OX
        ' bench 20 before 10.
        Assert.Equal({"Grupo", "Grupo", "Subtotal", "Grupo", "Subtotal", "Total"}, r.Select(Function(x) CStr(x("TipoFila"))))
        Assert.Equal({"20", "10", "", "10", "", ""}, r.Select(Function(x) Convert.ToString(x("C1"))))
        Assert.Equal({"", "", "Subtotal nivel 1", "", "Subtotal nivel 1", "TOTAL GENERAL"}, r.Select(Function(x) CStr(x("Etiqueta"))))
        ' Without the factor the weight is raw tonnes and the volume is the sum of the blocks'.
        Assert.Equal({300D, 100D, 400D, 200D, 200D, 600D}, r.Select(Function(x) CDec(x("Peso"))))
        Assert.Equal({120D, 40D, 160D, 80D, 80D, 240D}, r.Select(Function(x) CDec(x("Volumen"))))
    End Sub

    <Fact>
    Public Sub ABlockWithoutVolumeAddsNoneToTheReportOrTheExchange()
        Dim blocks = BlockReportData.Blocks()
        blocks.Rows(1)("VOL") = DBNull.Value
        Dim config = Configuration(useFactor:=False)

        ' OX keeps only 40 and the total 120, yet the exchange line still shows OX at 400 tonnes,
        ' so the block's weight still counts.
        Assert.Equal({40D, 80D, 120D}, Rows(MotorInformeNuevo.Calcular(blocks, config)).Select(Function(x) CDec(x("Volumen"))))
        Assert.StartsWith("""OX"",""40"",""400""", IntercambioInformeNuevo.CsvClasico(blocks, config).Split(ControlChars.Lf)(1))
    End Sub

    <Fact>
    Public Sub RejectsConfigurationsTheTableCannotAnswer()
        Dim blocks = BlockReportData.Blocks()
        Dim gap = Configuration()
        ' A level-2 group with no level-1 column leaves a gap in the levels.
        gap.Columnas(0).NivelGrupo = 2
        Assert.Throws(Of InvalidOperationException)(Sub() MotorInformeNuevo.Calcular(blocks, gap))

        Dim text = Configuration()
        ' A weighted grade on the text column LITO fails with a message mentioning numérico.
        text.Columnas(1).Campo = "LITO"
        Assert.Contains("numérico", Assert.Throws(Of ArgumentException)(Sub() MotorInformeNuevo.Calcular(blocks, text)).Message)

        Dim missing = Configuration()
        missing.CampoFactor = "DENSIDAD"
        ' A factor field absent from the table fails with a message naming it.
        Assert.Contains("DENSIDAD", Assert.Throws(Of ArgumentException)(Sub() MotorInformeNuevo.Calcular(blocks, missing)).Message)

        Dim origin = Configuration()
        ' Setting Origen to Oracle throws InvalidOperationException, not ArgumentException.
        origin.Origen = "Oracle"
        Assert.Throws(Of InvalidOperationException)(Sub() MotorInformeNuevo.Calcular(blocks, origin))
    End Sub
End Class
