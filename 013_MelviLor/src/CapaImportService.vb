Imports System.Data
Imports System.Text.Json
Imports GalvaRo
Imports GalvaRo.Capas
Imports RMFreeCore.Data.Capas
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Reads Capa datasource payloads on background STA worker threads so the UI thread stays responsive.
''' </summary>
Public NotInheritable Class CapaImportService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads Capa table calculations off the UI thread.
    ''' </summary>
    ''' <param name="source">DBBlk datasource information.</param>
    ''' <param name="cancellationToken">Cancellation token monitored before and after the read.</param>
    ''' <returns>The list of Capa calculations present in the datasource.</returns>
    Public Shared Function ReadCalculationsAsync(source As DbBlkInfo, cancellationToken As Threading.CancellationToken) _
        As Task(Of IReadOnlyList(Of CapaCalculation))
        Return OnWorker(Function() ReadCalculations(source), cancellationToken)
    End Function

    ''' <summary>
    ''' Reads a full Capa group off the UI thread.
    ''' </summary>
    ''' <param name="context">Capa datasource context.</param>
    ''' <param name="cancellationToken">Cancellation token monitored before and after the read.</param>
    ''' <returns>The rebuilt Capa group.</returns>
    Public Shared Function ReadGroupAsync(context As CapaDataSourceContext,
                                          cancellationToken As Threading.CancellationToken) As Task(Of CapaGroup)
        Return OnWorker(Function() ReadGroup(context, cancellationToken), cancellationToken)
    End Function

    ''' <summary>
    ''' Reads Capa selection fields off the UI thread.
    ''' </summary>
    ''' <param name="context">Capa datasource context.</param>
    ''' <param name="cancellationToken">Cancellation token monitored before and after the read.</param>
    ''' <returns>The fields available in the datasource.</returns>
    Public Shared Function ReadFieldsAsync(context As CapaDataSourceContext,
                                           cancellationToken As Threading.CancellationToken) _
        As Task(Of IReadOnlyList(Of CapaSelectionField))
        Return OnWorker(Function()
                            ' The engine is created and disposed on the worker thread.
                            Using engine As IDatabaseEngine = DatabaseEngineFactory.Create(context.DatabaseInfo)
                                Return New CapaDataReader(engine).ReadFields(context)
                            End Using
                        End Function, cancellationToken)
    End Function

    Private Shared Function OnWorker(Of T)(read As Func(Of T), cancellationToken As Threading.CancellationToken) _
        As Task(Of T)
        ' RunContinuationsAsynchronously keeps code awaiting this task from running inline on
        ' the worker thread when TrySet* is called.
        Dim completion As New TaskCompletionSource(Of T)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' A dedicated thread is used because thread-pool threads are MTA and their apartment
        ' state cannot be changed.
        Dim worker As New Threading.Thread(
            Sub()
                Try
                    ' Cancellation is only checked before and after the read, so a read that
                    ' has started runs to the end unless the delegate watches the token
                    ' itself.
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim result As T = read()
                    ' A read that finishes after cancellation has its result discarded.
                    cancellationToken.ThrowIfCancellationRequested()
                    completion.TrySetResult(result)
                Catch ex As OperationCanceledException
                    ' Any OperationCanceledException, including one raised for another token,
                    ' ends the task as cancelled with the caller's token.
                    completion.TrySetCanceled(cancellationToken)
                Catch ex As Exception
                    completion.TrySetException(ex)
                End Try
            End Sub)
        ' A background thread does not keep the process alive on exit.
        worker.IsBackground = True
        worker.Name = "Capa reader"
        ' This must be set before Start, which throws otherwise.
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
        Return completion.Task
    End Function

    Public Shared Function ReadCalculations(source As DbBlkInfo) As IReadOnlyList(Of CapaCalculation)
        Using engine As IDatabaseEngine = DatabaseEngineFactory.Create(source)
            Return New CapaDataReader(engine).ReadCalculations()
        End Using
    End Function

    Public Shared Function ReadGroup(context As CapaDataSourceContext,
                                     Optional cancellationToken As Threading.CancellationToken = Nothing) _
        As CapaGroup
        ' The read uses a JSON round-tripped copy, so later changes to the caller's context do
        ' not reach the worker. Members that System.Text.Json does not serialize are not
        ' carried over.
        Dim stable As CapaDataSourceContext = JsonSerializer.Deserialize(Of CapaDataSourceContext)(
            JsonSerializer.Serialize(context))

        Using engine As IDatabaseEngine = DatabaseEngineFactory.Create(stable.DatabaseInfo)
            Using table As DataTable = New CapaDataReader(engine).ReadUnits(stable, cancellationToken)
                Return CapaTableReader.Read(
                    table, stable.CalculationName, stable.CalculationId, stable.Variant, stable, cancellationToken)
            End Using
        End Using
    End Function

End Class
