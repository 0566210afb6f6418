Imports System.IO
Imports System.Resources
Imports System.Xml.Linq
Imports WpfRecMin

' The start, from the main window's Loaded handler (left toolbars, the open popup) to a new project
' tab (the tree's toolbar), loads these icons through ToolbarIconLoader (/Images/<name>_<size>.png,
' falling back to _20) and these styles through FindResource / StaticResource; a missing one throws.
' ToolbarIconLoader needs WPF, so the program's built resources and Application.xaml are read here.
Public Class StartResourcesTests
    Private Shared ReadOnly Icons As String() = (
        "new open_rmrx rmrx_save open_new_project open_add_project open_view_project totsave rmrxcopy rmrxpaste " &
        "totopen sonopen blkopen capa t3open supopen linopen openlinf ptsopen notaopen opencapa opendxf ima_a " &
        "enlin ensup ent3 empts1 enbar engeo element_vertex element_edge element_continuousline element_face " &
        "element_move element_delete element_selectpointer element_selectrectangle element_selectpolygon " &
        "element_selectclear linsave linsavef linborra lindiv linsubir lincopy supsave supborra supcopy " &
        "savepts borrapts ptsverdata ptsvercolor ptsvercolor1 ptsdelint3 ptsdeloutt3 ptstocsv ptscopy sonact " &
        "notasave notaborra notacopy t3save t3borra t3copy t3_r1 t3_r2 t3_r4 sonsave sonborra soncopy " &
        "sonbarras sonlito blksave blkborra blkcopy imgMoveUp imgMoveDown treeexpand treecollapse treeshow treehide").Split(" "c)

    Private Shared ReadOnly Styles As String() = {"TopToolbarButtonStyle", "TopToolbarToggleStyle", "ToolbarElementButtonStyle",
                                                 "ToolbarElementToggleStyle", "CheckBtnStyle", "StackToolTipStyle"}

    <Fact>
    Public Sub IconsAndStylesTheStartAsksForAreThere()
        Dim resources As New HashSet(Of String)
        Using reader As New ResourceReader(GetType(PitConfiguration).Assembly.GetManifestResourceStream("WpfRecMin.g.resources"))
            Dim entry = reader.GetEnumerator()
            While entry.MoveNext()
                resources.Add(CStr(entry.Key))
            End While
        End Using
        Assert.Empty(Icons.Where(Function(name) Not resources.Contains($"images/{name.ToLowerInvariant()}_20.png")))

        Dim folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(folder.FullName, "015_WpfRecMin", "src", "Application.xaml"))
            folder = folder.Parent
        End While
        Dim keys = XDocument.Load(Path.Combine(folder.FullName, "015_WpfRecMin", "src", "Application.xaml")).Descendants().
            Select(Function(element) CStr(element.Attribute(XName.Get("Key", "http://schemas.microsoft.com/winfx/2006/xaml"))))
        Assert.Empty(Styles.Except(keys))
    End Sub
End Class
