Option Strict On
Option Infer On
Option Explicit On

Imports System.Xml.Linq
Imports GarmeRen

Public NotInheritable Class SondeoToolbarOperations

    ' Agrupa la edición masiva de los grupos de sondeos.
    ' Es quien decide qué grupos pertenecen al conjunto editable, cómo se expone
    ' su XML y cómo se registra su borrado como una acción deshacible.
    ' Obtiene los grupos vigentes para integrarse en la barra de herramientas; los
    ' grupos borrados quedan fuera porque ya no representan datos activos.
    Public Shared Function Nodes(project As ProyectoGeom) As List(Of EntityRef)
        ' Indexes are positions in Groups; deleted groups are skipped, so the list can have gaps.
        If project Is Nothing OrElse project.IsDisposed Then Return New List(Of EntityRef)()
        Return Enumerable.Range(0, project.Sondeos.Groups.Count).
            Where(Function(i) Not project.Sondeos.Groups(i).Deleted).
            Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Sondeo, .GroupIndex = i}).
            ToList()
    End Function

    ' Prepara el documento XML con los grupos de sondeos vigentes.
    Public Shared Function Document(project As ProyectoGeom) As XDocument
        ' Only groups that are not deleted are exported.
        Return RecMinImporter.GenerarRMRXDocumento(project, RecMinImporter.RMRXExportMode.SelectionOnly, New HashSet(Of EntityRef)(Nodes(project)))
    End Function

    ' Elimina todos los grupos editables mediante el comando del documento para que
    ' la acción conserve la semántica habitual de deshacer y rehacer la eliminación.
    Public Shared Function DeleteAll(project As ProyectoGeom, description As String) As Boolean
        Dim refs = Nodes(project)
        ' With no live groups no command is executed and False is returned.
        If refs.Count = 0 Then Return False
        ' Groups are only flagged Deleted and stay in the list, so indexes stay stable and undo
        ' clears the flag.
        project.EjecutarComando(New GroupPropertyChangeCommand(Of Boolean)(
            project, project.GetGroups(TipoEntidad.Sondeo),
            refs.Select(Function(r) r.GroupIndex),
            Function(g) g.Deleted,
            Sub(g, value) g.Deleted = value,
            True, description))
        Return True
    End Function
End Class
