Imports System.IO
Imports System.Xml.Linq
Imports QuavaRex.BlockReports
Imports RMFreeCore.Common

Public Class BlockReportTemplateTests

    Private Shared Function Names(store As ReportTemplateStore) As String()
        Return store.List().Select(Function(t) t.Nombre).ToArray()
    End Function

    <Fact>
    Public Sub TemplatesSaveRenameDeleteAndListInTheUserCatalog()
        ' root receives the user catalog; host is the folder the seed catalog is read from.
        Dim root = TempFolder(), host = TempFolder()
        Dim storage As New RecMinUserStorage(root, New RecMinStorageSources())
        ' The program's own catalog ships empty beside it.
        Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ReportTemplateStore.RelativeCatalog)))
        ' With no seed and no program folder given, the store lists nothing.
        Assert.Empty(New ReportTemplateStore(Nothing, Nothing, Nothing, Nothing, storage).List())
        ' The catalog that ships beside the program seeds the list.
        Dim seed = Path.Combine(host, ReportTemplateStore.RelativeCatalog)
        Directory.CreateDirectory(Path.GetDirectoryName(seed))
        ' A throwaway store writes Base into the seed path, creating the catalog that host offers.
        Call New ReportTemplateStore(seed, Nothing, Nothing, TempFolder(), storage).Save("Base", Configuration())
        Dim store As New ReportTemplateStore(Nothing, Nothing, Nothing, host, storage)
        ' The store's own file lies under the user root, not under host, yet it lists the seeded
        ' Base.
        Assert.Equal(Path.Combine(root, ReportTemplateStore.RelativeCatalog), store.FilePath)
        Assert.Equal({"Base"}, Names(store))

        Dim config = Configuration()
        config.Conexion.Servidor = "db.example"
        ' Save trims the name and returns the form it stored.
        Assert.Equal("Leyes OX", store.Save("  Leyes OX ", config))
        Dim saved = store.List().Single(Function(t) t.Nombre = "Leyes OX").Configuracion
        Assert.Equal({"LITO", "AU", "CU"}, saved.Columnas.Select(Function(c) c.Campo))
        Assert.Equal("TONS", saved.CampoPeso)
        ' Only the layout is kept: the connection and the table's volume field are not.
        Assert.Equal("localhost", saved.Conexion.Servidor)
        Assert.Equal("", saved.CampoVolumenBloque)

        ' Lookup ignores case, so leyes ox finds Leyes OX.
        store.Rename("leyes ox", "Leyes óxidos")
        Assert.Equal({"Base", "Leyes óxidos"}, Names(store))
        ' BASE collides with Base when case is ignored, so the rename is refused.
        Assert.Throws(Of ArgumentException)(Sub() store.Rename("Leyes óxidos", "BASE"))
        store.Delete("Base")
        store.Delete("Leyes óxidos")
        Assert.Empty(Names(store))
        ' Deleting a name that is no longer listed throws.
        Assert.Throws(Of ArgumentException)(Sub() store.Delete("Base"))

        ' The seed's template stays hidden by name in the user's catalog, and a new store reads the same.
        Dim catalog = XDocument.Load(store.FilePath)
        Assert.Equal("ReportTemplates", catalog.Root.Name.LocalName)
        ' Besides each deleted name, the list keeps the renamed-away name as the rename call wrote
        ' it; ordinal order puts uppercase before lowercase.
        Assert.Equal({"Base", "Leyes óxidos", "leyes ox"}, catalog.Root.Element("DeletedNames").Elements("Name").Select(Function(e) e.Value).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' A fresh store over the same host and storage reads those names back, so the seed's Base
        ' stays hidden.
        Assert.Empty(Names(New ReportTemplateStore(Nothing, Nothing, Nothing, host, storage)))
        ' Saving a hidden name brings it back into the list.
        store.Save("Base", Configuration())
        Assert.Equal({"Base"}, Names(store))
    End Sub

    <Fact>
    Public Sub OldTemplateFilesAreImportedAndBrokenCatalogsRefused()
        Dim folder = TempFolder()
        Dim old = Path.Combine(folder, "viejo.xml")
        ' The old format repeats the name Oro and keeps group fields and element fields apart.
        File.WriteAllText(old, "<Plantillas><Plantilla><Nombre>Oro</Nombre><Titulo>Oro por banco</Titulo><Volumen>true</Volumen><Sin_subtotales>true</Sin_subtotales>" &
                               "<Grupos><Campo nombre=""BANCO"" titulo=""Banco"" orden=""DESC""/></Grupos>" &
                               "<Elementos><Campo nombre=""AU"" titulo=""Au"" decimales=""3""/></Elementos></Plantilla>" &
                               "<Plantilla><Nombre>Oro</Nombre><Titulo>Copia</Titulo></Plantilla></Plantillas>")
        Dim imported = ReportTemplateStore.ReadCatalog(old).Templates
        ' A repeated name is imported with a numbered suffix instead of being dropped.
        Assert.Equal({"Oro", "Oro (2)"}, imported.Select(Function(t) t.Nombre))
        Dim config = imported(0).Configuracion
        ' Group fields come before element fields; orden DESC sets Descendente, Sin_subtotales
        ' turns subtotals off and Volumen true sets a block volume of 1.
        Assert.Equal({"BANCO", "AU"}, config.Columnas.Select(Function(c) c.Campo))
        Assert.True(config.Columnas(0).Descendente)
        Assert.Equal(3, config.Columnas(1).Decimales)
        Assert.False(config.Subtotales)
        Assert.Equal(1D, config.VolumenBloque)

        Dim broken = Path.Combine(folder, "roto.xml")
        ' A and a clash when case is ignored, so the catalog is refused with a fixed message key.
        File.WriteAllText(broken, "<ReportTemplates><Templates><Template><Nombre>A</Nombre></Template><Template><Nombre>a</Nombre></Template></Templates><DeletedNames/></ReportTemplates>")
        Assert.Equal("TemplateCatalogInvalid", Assert.Throws(Of InvalidDataException)(Function() ReportTemplateStore.ReadCatalog(broken)).Message)
        ' A name of only spaces and a tab is invalid.
        Assert.Throws(Of ArgumentException)(Function() ReportTemplateStore.ValidName(" " & vbTab & " "))
    End Sub
End Class
