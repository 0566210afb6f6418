' Lists the non-deleted line or point groups of a project and acts on all of them at once, either
' exporting them as an RMRX selection document or marking them deleted through one command.
Option Infer On
Option Strict On
Option Explicit On

Imports GarmeRen

Public NotInheritable Class EntityNodeToolbarOperations

    Public Shared Function Nodes(project As ProyectoGeom, kind As TipoEntidad) As List(Of EntityRef)
        ' Only line and point kinds are accepted; any other kind throws even when the project is
        ' missing.
        If kind <> TipoEntidad.Linea AndAlso kind <> TipoEntidad.Punto Then Throw New ArgumentOutOfRangeException(NameOf(kind))
        If project Is Nothing OrElse project.IsDisposed Then Return New List(Of EntityRef)
        Dim groups = project.GetGroups(kind)
        Return Enumerable.Range(0, groups.Count).Where(Function(i) Not groups(i).Deleted).Select(Function(i) New EntityRef With {.Tipo = kind, .GroupIndex = i}).ToList
    End Function

    Public Shared Function Document(project As ProyectoGeom, kind As TipoEntidad) As Xml.Linq.XDocument
        Return RecMinImporter.GenerarRMRXDocumento(project, RecMinImporter.RMRXExportMode.SelectionOnly, New HashSet(Of EntityRef)(Nodes(project, kind)))
    End Function

    Public Shared Function DeleteAll(project As ProyectoGeom, kind As TipoEntidad, description As String) As Boolean
        Dim refs = Nodes(project, kind)
        If refs.Count = 0 Then Return False
        ' One command sets Deleted to True on every listed group; False is returned without
        ' running a command when none remain.
        project.EjecutarComando(New GroupPropertyChangeCommand(Of Boolean)(project, project.GetGroups(kind), refs.Select(Function(r) r.GroupIndex), Function(g) g.Deleted, Sub(g, value) g.Deleted = value, True, description))
        Return True
    End Function
End Class
