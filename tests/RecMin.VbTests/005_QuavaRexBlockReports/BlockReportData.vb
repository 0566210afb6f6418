Imports System.Data
Imports QuavaRex.BlockReports

''' <summary>
''' A small block table: two oxide blocks and one sulphide block, with gold and copper grades,
''' tonnes, a tonnage factor and each block's volume; the copper of one oxide block is missing.
''' </summary>
Friend Module BlockReportData

    Friend Function Blocks() As DataTable
        Dim table As New DataTable("Blocks")
        table.Columns.Add("LITO", GetType(String))
        table.Columns.Add("BANCO", GetType(Integer))
        table.Columns.Add("AU", GetType(Double))
        table.Columns.Add("CU", GetType(Double))
        table.Columns.Add("TONS", GetType(Double))
        table.Columns.Add("F", GetType(Double))
        table.Columns.Add("VOL", GetType(Double))
        table.Rows.Add("OX", 10, 1.0, 0.5, 100.0, 1.0, 40.0)
        table.Rows.Add("OX", 20, 3.0, DBNull.Value, 300.0, 1.0, 120.0)
        table.Rows.Add("SU", 10, 2.0, 1.0, 200.0, 1.5, 80.0)
        Return table
    End Function

    ''' <summary>Grouped by LITO, gold and copper weighted by tonnes, with each block's volume.</summary>
    Friend Function Configuration(Optional useFactor As Boolean = True) As ConfiguracionInformeNuevo
        Dim config As New ConfiguracionInformeNuevo With {.Idioma = "en-US", .Titulo = "Leyes por litología", .NotaPie = "Mina Norte",
            .CampoPeso = "TONS", .CampoFactor = "F", .UsarFactor = useFactor, .MostrarVolumen = True, .CampoVolumenBloque = "VOL"}
        config.Columnas.Add(New ColumnaInformeNuevo With {.Campo = "LITO", .Titulo = "Litología", .NivelGrupo = 1})
        config.Columnas.Add(New ColumnaInformeNuevo With {.Campo = "AU", .Titulo = "Au g/t", .Agregacion = "Media ponderada"})
        config.Columnas.Add(New ColumnaInformeNuevo With {.Campo = "CU", .Titulo = "Cu %", .Decimales = 3, .Agregacion = "Media ponderada"})
        Return config
    End Function

    Friend Function TempFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "recmin-005-" & Guid.NewGuid().ToString("N"))).FullName
    End Function
End Module
