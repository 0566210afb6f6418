Imports System.IO
Imports MelviLor
Imports RMFreeCore.Models
Imports WpfRecMin

''' <summary>
''' Each Store() call builds a new store over the same JSON path, so a value one call remembers and
''' a later call returns stands for a later session.
''' </summary>
Public Class ProjectFileFolderPreferencesTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID suffix, 32 hex digits in the "N" format, gives each test instance its own folder,
    ''' which Dispose deletes with everything in it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinFolders" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every project made here is kept so that Dispose can release it.
    ''' </summary>
    Private ReadOnly _projects As New List(Of ProyectoGeom)

    Private Function Project(Optional codigo As Integer = 0) As ProyectoGeom
        Dim p As New ProyectoGeom()
        ' A codigo of 0 leaves the project without a deposit; any other number gives it a deposit
        ' reference, so Project(7) and Project(8) stand for two different deposits.
        If codigo <> 0 Then p.DefaultDeposit = New RecMinDepositReference(codigo, "Mina", BlockDatabaseType.MariaDb, 1, "mina", "")
        _projects.Add(p)
        Return p
    End Function

    Private Function Store() As ProjectFileFolderPreferences
        Return New ProjectFileFolderPreferences(Path.Combine(_folder, "FileDialogFolders.json"))
    End Function

    Private Function Folder(name As String) As String
        Dim path = IO.Path.Combine(_folder, name)
        ' The folder must really exist, because the store returns nothing for a folder that is
        ' gone.
        Directory.CreateDirectory(path)
        Return path
    End Function

    <Fact>
    Public Sub FolderIsRememberedPerDepositAndFileKind()
        Dim drawings = Folder("drawings")
        ' Remember receives a file path, and the test expects the folder that holds it back.
        Store().Remember(Project(7), "dxf", Path.Combine(drawings, "pit.dxf"))

        ' A later session with the same deposit opens DWG files (the DXF kind) there; other kinds
        ' and other deposits are not steered.
        Assert.Equal(drawings, Store().InitialDirectory(Project(7), ".DWG"))
        Assert.Null(Store().InitialDirectory(Project(7), "SHP"))
        Assert.Null(Store().InitialDirectory(Project(8), "DXF"))
    End Sub

    <Fact>
    Public Sub ProjectWithoutDepositKeepsItsFoldersInMemoryOrInItsContext()
        Dim images = Folder("images")
        Dim drawing = Project()
        Store().Remember(drawing, "PNG", Path.Combine(images, "ortho.png"))
        Assert.Equal(images, Store().InitialDirectory(drawing, "TIF"))
        ' With no deposit nothing reaches the JSON file, yet the folder still comes back above.
        Assert.False(File.Exists(Path.Combine(_folder, "FileDialogFolders.json")))

        ' Opened into a deposit's project: the deposit's record keeps it.
        Store().RememberOpened(drawing, Project(7), "PNG", Path.Combine(images, "ortho.png"))
        Assert.Equal(images, Store().InitialDirectory(Project(7), "JPG"))

        ' Deleting the folder makes the stored entry read as Nothing, so InitialDirectory checks
        ' that the folder still exists.
        Directory.Delete(images)
        Assert.Null(Store().InitialDirectory(Project(7), "JPG"))
    End Sub

    <Fact>
    Public Sub UnreadableFileIsNotWrittenOver()
        Dim drawings = Folder("drawings")
        Dim stored = Path.Combine(_folder, "FileDialogFolders.json")
        ' A lone "{" is JSON that cannot be parsed.
        File.WriteAllText(stored, "{")
        Store().Remember(Project(7), "DXF", Path.Combine(drawings, "pit.dxf"))
        ' A damaged file, or one another program holds, keeps the folders it stores.
        Assert.Equal("{", File.ReadAllText(stored))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Projects are disposed before their temp folder is removed.
        For Each p In _projects : p.Dispose() : Next
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub
End Class
