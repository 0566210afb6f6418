' Copies the entities that fall inside a projected import window from one project into another.
' Add passes the source and window to ViewportImportFilter.Apply, then collects the keys of the
' source's non-deleted draw items in drawing order and runs one copy command on the destination;
' IsAvailable limits this to 2D view states.
Imports MelviLor
Imports GalvaRo.Import

Public NotInheritable Class ViewportImportTransfer

    Public Shared Function IsAvailable(state As ViewState) As Boolean
        ' Accepts the 2D view types, XY through YZ: the views FrmDraw.CaptureImportWindow projects.
        Return state IsNot Nothing AndAlso state.TipoVista >= TipoVista.XY AndAlso state.TipoVista <= TipoVista.YZ
    End Function

    Public Shared Function Add(source As ProyectoGeom, destination As ProyectoGeom, window As ProjectedImportWindow, description As String) As Integer
        ' A null or disposed destination returns 0 before the source is filtered at all.
        If destination Is Nothing OrElse destination.IsDisposed Then Return 0

        ViewportImportFilter.Apply(source, window)
        Dim keys = source.GetDrawItemsOrdered().Where(Function(item) Not item.Deleted).Select(Function(item) item.Key).ToArray()
        If keys.Length = 0 Then Return 0

        ' All keys go into a single command, so the count returned is the number of keys handed
        ' over, not a count confirmed by the copy.
        destination.EjecutarComando(New CopyProjectEntitiesCommand(source, destination, keys, description))
        Return keys.Length
    End Function
End Class
