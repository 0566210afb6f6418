Option Strict On
Option Infer On
Option Explicit On

Imports System.Globalization
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Active hole ids of one group, parsed as integers; any failure throws ArgumentException whose
''' message is the reason code.
''' </summary>
Public NotInheritable Class SondeoNamedSelectionOperations

    ' Devuelve los ids activos de un grupo de sondeos importado desde un origen.
    ' Es quien decide si una selección nominal existe para ese origen y tiene
    ' sentido persistirla; trabaja con los identificadores exactos del grupo.
    Public Shared Function ActiveIds(project As ProyectoGeom, index As Integer) As Integer()
        If project Is Nothing OrElse project.IsDisposed OrElse
            index < 0 OrElse index >= project.Sondeos.Groups.Count Then
            Throw New ArgumentException("NoSource")
        End If

        ' A deleted group or one whose source is flagged unavailable counts as missing, the same
        ' as an out-of-range index.
        Dim group = project.Sondeos.Groups(index)
        If group.Deleted OrElse SondeoSourceAvailability.IsUnavailable(TryCast(group.DataSourceContext, SondeoDataSourceContext)) Then
            Throw New ArgumentException("NoSource")
        End If

        ' A set, so holes sharing an id yield that id once.
        Dim result As New HashSet(Of Integer)
        For Each hole In project.Sondeos.GetSondeosOfGroup(index).Where(Function(item) item.Active)
            Dim id As Integer
            ' One non-numeric id among the active holes rejects the whole group rather than
            ' skipping that hole.
            If Not Integer.TryParse(hole.Id, NumberStyles.Integer, CultureInfo.InvariantCulture, id) Then
                Throw New ArgumentException("InvalidIds")
            End If

            result.Add(id)
        Next

        ' A group with no active holes is an error, never an empty array.
        If result.Count = 0 Then
            Throw New ArgumentException("NoActive")
        End If

        Return result.ToArray()
    End Function
End Class
