Imports System.Threading
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes

''' <summary>
''' Reads the drill-hole tables chosen in SondeoTableImportDialog: each file (delimited text, or the first
''' or named sheet of a workbook) is read as a table and its columns are given the roles their headers
''' suggest (SondeoTableImport.Analyze).
''' </summary>
Public NotInheritable Class SondeoTableReader

    Private Sub New()
    End Sub

    ''' <summary>Kind, path, separator (Nothing detects it) and header flag of each file, in the order given.</summary>
    Public Shared Function ReadInput(input As IEnumerable(Of (Kind As SondeoImportKind, Path As String, Separator As Char?, Header As Boolean?)),
                                     sheet As String, token As CancellationToken) As List(Of SondeoImportFile)
        Dim files As New List(Of SondeoImportFile)
        For Each item In input
            token.ThrowIfCancellationRequested()
            Dim header = item.Header.GetValueOrDefault(True)
            Dim table As BlockImportTable
            If IO.Path.GetExtension(item.Path).Equals(".xls", StringComparison.OrdinalIgnoreCase) Then
                Dim names = RMFreeCore.Data.Blocks.BlockSpreadsheetReader.Sheets(item.Path)
                Dim name = If(String.IsNullOrEmpty(sheet), names.FirstOrDefault(), sheet)
                If String.IsNullOrEmpty(name) Then Throw New ArgumentException("MissingSheet")
                table = BlockImportFile.FromRows(item.Path, RMFreeCore.Data.Blocks.BlockSpreadsheetReader.Read(item.Path, name, token), header, name, names, Chr(0), token, False, Integer.MaxValue)
            Else
                table = BlockImportFile.Read(item.Path, sheet, item.Separator, header, token)
            End If
            files.Add(SondeoTableImport.Analyze(item.Kind, table, header, token))
        Next
        Return files
    End Function

End Class
