Imports System.IO
Imports System.Threading

''' <summary>
''' Bridge to the PDF 3D backend (part 003), which the program does not reference: RecMin.Pdf3D.dll is
''' loaded at run time from beside the executable, as Pdf3DModule.Available checks, and its
''' Pdf3DExporter.ExportAsync writes the PDF. The project is passed through as it is.
''' </summary>
Public NotInheritable Class U3DBuilder

    ''' <summary>
    ''' Writes the project to <paramref name="destination" /> with the preview image and, when the 3D
    ''' view is shown, its legends; returns the backend's warnings. Errors of the backend come back as
    ''' a TargetInvocationException around them.
    ''' </summary>
    Public Shared Function BuildPdf(project As Object, destination As String, preview As Byte(), legends3D As Boolean,
                                    progress As Action(Of String), token As CancellationToken) As IEnumerable(Of String)
        Dim backend = Reflection.Assembly.LoadFrom(Path.Combine(System.AppContext.BaseDirectory, "RecMin.Pdf3D.dll"))
        Dim exporter = backend.GetType("QuavaRex.Pdf3D.Pdf3DExporter", True)
        Dim reporter As IProgress(Of String) = If(progress Is Nothing, Nothing, New Progress(Of String)(progress))
        Dim export = DirectCast(exporter.GetMethod("ExportAsync").Invoke(Nothing, New Object() {project, destination, reporter, token, preview, legends3D}), Task)
        export.GetAwaiter().GetResult()
        Dim report = export.GetType().GetProperty("Result").GetValue(export)
        Return DirectCast(report.GetType().GetProperty("Warnings").GetValue(report), String())
    End Function

End Class
