' Captures a project as an XDocument, together with its revision, under the project's lock, so
' that later writes to disk read only this captured copy.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading

''' <summary>Неизменяемый срез проекта для записи без блокировки ввода и отображения.</summary>
Public NotInheritable Class ProjectDocumentSnapshot
    Private _Revision As Long
    Private ReadOnly _document As XDocument
    Public ReadOnly Property Revision As Long
        Get
            Return _Revision
        End Get
    End Property

    ''' <summary>
    ''' Rejects a missing or disposed project. The lock keeps the revision and the exported content
    ''' from the same state, and deleted items are left out.
    ''' </summary>
    Public Sub New(ByVal project As ProyectoGeom)
        If project Is Nothing OrElse project.IsDisposed Then Throw New ArgumentException("EmptySource")
        SyncLock project.SyncGeom
            _Revision = project.DocumentRevision
            _document = RecMinImporter.GenerarRMRXDocumento(project, RecMinImporter.RMRXExportMode.AllExceptDeleted, Nothing)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only a .rmrx extension, in any case, is accepted. After a cancellation check, the document
    ''' is saved to the temporary path that WriteAtomically supplies.
    ''' </summary>
    Public Sub Write(ByVal path As String, Optional ByVal cancellation As CancellationToken = Nothing)
        If Not String.Equals(IO.Path.GetExtension(path), ".rmrx", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("InvalidDocumentFormat")
        ProjectDocumentFiles.WriteAtomically(path, Sub(temporary As String)
                                                       cancellation.ThrowIfCancellationRequested()
                                                       _document.Save(temporary)
                                                   End Sub, cancellation)
    End Sub
End Class
