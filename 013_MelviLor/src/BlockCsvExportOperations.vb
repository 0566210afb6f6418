' Exports one block group to CSV. When the group has a block database context, attribute columns
' are filled from that database; otherwise the whole job goes to the plain exporter. Field names
' fix the column order, and database rows are collected only for blocks in the group. A per-column
' lookup function and the CSV types derived from the field types are then handed to
' BlockCsvExporter.
Imports System.IO
Imports System.Threading
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Puente CSV vaciado por <see cref="BlockManager"/>. Las columnas de atributos se
''' resuelven aquí mediante la infraestructura común de datos, sin reabrir rutas
''' completas ni probar motores uno a uno.
''' </summary>
Public NotInheritable Class BlockCsvExportOperations

    Public Shared Function Export(manager As BlockManager, groupIndex As Integer, path As String,
                                  Optional cancellation As CancellationToken = Nothing,
                                  Optional progress As IProgress(Of BlockCsvProgress) = Nothing) _
        As BlockCsvResult

        ' Groups without a BlockDataSourceContext take the default export, with no database read.
        Dim context = TryCast(manager.Groups(groupIndex).DataSourceContext, BlockDataSourceContext)
        If context Is Nothing Then
            Return BlockCsvExporter.Export(manager, groupIndex, path, cancellation, progress)
        End If

        cancellation.ThrowIfCancellationRequested()
        Dim fields = New BlockDatabaseUpdater().ReadFields(context, cancellation)
        Dim columns = fields.Select(Function(f) f.Name).ToArray()
        Dim values As New Dictionary(Of BlockDatabaseKey, Object())
        Dim requiredKeys As New HashSet(Of BlockDatabaseKey)(
            manager.GetBlocksOfGroup(groupIndex).Select(Function(b) New BlockDatabaseKey(b.Idx, b.Idy, b.Idz)))
        ' An empty group skips reading the database, and every lookup then returns Nothing.
        If requiredKeys.Count > 0 Then
            BlockDataSourceFactory.Create(context.DatabaseInfo.TipoDb).ReadBlocks(
                context.DatabaseInfo, columns,
                Sub([record])
                    cancellation.ThrowIfCancellationRequested()
                    Dim key As New BlockDatabaseKey(
                        Convert.ToInt32([record]("idx")),
                        Convert.ToInt32([record]("idy")),
                        Convert.ToInt32([record]("idz")))
                    ' Records for blocks outside the group are dropped. A second record with the
                    ' same idx, idy and idz stops the export rather than overwriting the first.
                    If Not requiredKeys.Contains(key) Then Return
                    If values.ContainsKey(key) Then
                        Throw New InvalidDataException("Índices de bloque duplicados en la base de datos: " & key.ToString())
                    End If
                    ' Each value is copied by record ordinal, so position i in the row is the
                    ' column that byName maps from columns(i). DBNull becomes Nothing.
                    Dim row(columns.Length - 1) As Object
                    For i As Integer = 0 To row.Length - 1
                        row(i) = If([record].IsDBNull(i), Nothing, [record].GetValue(i))
                    Next
                    values.Add(key, row)
                End Sub)
        End If
        Dim types = fields.ToDictionary(Function(f) f.Name,
                                        Function(f) CsvType(f.DataType),
                                        StringComparer.OrdinalIgnoreCase)
        ' Name lookups ignore case, matching the types dictionary.
        Dim byName As Dictionary(Of String, Integer) = columns _
            .Select(Function(name, i) New With {.Name = name, .Index = i}).ToDictionary(Function(f) f.Name, Function(f) f.Index, StringComparer.OrdinalIgnoreCase)
        Return BlockCsvExporter.Export(
            manager, groupIndex, path, cancellation, progress,
            columns,
            Function(block, name)
                Dim row() As Object = Nothing
                ' A block with no database record yields Nothing for every column.
                Return If(values.TryGetValue(New BlockDatabaseKey(block.Idx, block.Idy, block.Idz), row),
                          row(byName(name)), Nothing)
            End Function,
            types)
    End Function

    ''' <summary>
    ''' Maps a field's .NET type to a CSV field type by exact type match, and any type not listed
    ''' falls back to String.
    ''' </summary>
    Private Shared Function CsvType(type As Type) As BlockFieldType
        If type Is GetType(Boolean) Then Return BlockFieldType.Boolean
        If type Is GetType(Date) OrElse type Is GetType(DateTimeOffset) Then
            Return BlockFieldType.Date
        End If
        If type Is GetType(Single) Then Return BlockFieldType.Single
        ' Int64, UInt64 and UInt32 can exceed the Int32 range, so they widen to Double rather than
        ' Integer.
        If type Is GetType(Double) OrElse type Is GetType(Decimal) OrElse
           type Is GetType(Int64) OrElse type Is GetType(UInt64) OrElse
           type Is GetType(UInt32) Then Return BlockFieldType.Double
        If type Is GetType(Int32) OrElse type Is GetType(Int16) OrElse
           type Is GetType(UInt16) OrElse type Is GetType(Byte) OrElse
           type Is GetType(SByte) Then Return BlockFieldType.Integer
        Return BlockFieldType.String
    End Function

End Class
