' Stores and reloads the settings of the block-model IDW interpolation tool as JSON, keeping one
' entry per deposit plus the most recently saved one. BlockInterpolationParameters holds the
' settings and checks them in Validate. BlockInterpolationPreferences runs every read and write
' through ValidCopy, which validates the settings and returns a separate JSON round-tripped copy,
' so invalid entries are never returned or saved. Every Read and Save rereads the whole file under
' a lock shared by all instances. ResolveDeposit picks the deposit key that callers pass to Read
' and Save.
Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Xml
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Serializable parameters for the block-model IDW interpolation tool.
''' </summary>
Public Class BlockInterpolationParameters
    Public Property Composites As New CompositeOptions
    Public Property Interpolation As New BlockIdwOptions

    Public Property CategoryReference As String = ""

    ''' <summary>
    ''' Validate accepts Nothing here but rejects any blank entry in the array.
    ''' </summary>
    Public Property SourceFields As String() = Array.Empty(Of String)()

    ''' <summary>When True, only the active blocks of the target model receive values.</summary>
    Public Property OnlyActive As Boolean = True

    ''' <summary>When True, writes the neighbor-count and distance diagnostics.</summary>
    Public Property Diagnostics As Boolean = True

    Public Property KeepUnknown As Boolean = True
    Public Property CategoryTarget As String = "CAT_IDW"
    Public Property CountTarget As String = "NMUE_IDW"
    ''' <summary>
    ''' Validate always requires CategoryTarget; CountTarget and DistanceTarget must be non-blank
    ''' only when Diagnostics is True.
    ''' </summary>
    Public Property DistanceTarget As String = "DIST_IDW"

    ''' <summary>
    ''' Checks that the composite and interpolation options and the target field
    ''' names are usable before the interpolator executes.
    ''' </summary>
    Public Sub Validate()
        ' These null checks come before the nested Validate calls, so missing options fail as
        ' ArgumentException, which ValidCopy catches.
        If Composites Is Nothing OrElse Interpolation Is Nothing OrElse
           Interpolation.Categories Is Nothing OrElse
           Interpolation.Categories.Any(Function(rule) rule Is Nothing) Then
            Throw New ArgumentException("InvalidIdwOptions")
        End If
        Composites.Validate()
        If Composites.IncludedDomains IsNot Nothing AndAlso
           Composites.IncludedDomains.Any(Function(name) name Is Nothing) Then
            Throw New ArgumentException("InvalidCompositeOptions")
        End If
        If SourceFields IsNot Nothing AndAlso
           SourceFields.Any(Function(name) String.IsNullOrWhiteSpace(name)) Then
            Throw New ArgumentException("NoFields")
        End If
        ' Guards the +1 below from overflowing. A CategoryField of 2 is validated against 3, and a
        ' negative one such as -1 against the floor of 1.
        If Interpolation.CategoryField = Integer.MaxValue Then
            Throw New ArgumentException("InvalidIdwOptions")
        End If
        Interpolation.Validate(Math.Max(1, Interpolation.CategoryField + 1))
        If String.IsNullOrWhiteSpace(CategoryTarget) OrElse
           (Diagnostics AndAlso (String.IsNullOrWhiteSpace(CountTarget) OrElse
                                 String.IsNullOrWhiteSpace(DistanceTarget))) Then
            Throw New ArgumentException("InvalidFieldName")
        End If
    End Sub
End Class

''' <summary>
''' Persists the block interpolator preferences as a JSON file in the application
''' drawing folder. Parameters are stored by deposit so that each deposit keeps
''' its own selection.
''' </summary>
Public NotInheritable Class BlockInterpolationPreferences
    Private ReadOnly _path As String
    ''' <summary>
    ''' Shared, so instances built with different paths still wait on the same lock within the
    ''' process.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "BlockInterpolationPreferences.json"))
    End Sub

    ''' <summary>
    ''' A missing file, an I/O or access error, malformed JSON or a literal null all give an empty
    ''' Storage. A stored null Deposits list is replaced so callers can search and add without null
    ''' checks.
    ''' </summary>
    Private Function ReadStorage() As Storage
        Try
            If File.Exists(_path) Then
                Dim stored = JsonSerializer.Deserialize(Of Storage)(File.ReadAllText(_path))
                If stored IsNot Nothing Then
                    If stored.Deposits Is Nothing Then
                        stored.Deposits = New List(Of DepositParameters)
                    End If
                    Return stored
                End If
            End If
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As System.Text.Json.JsonException
        End Try
        Return New Storage
    End Function

    ''' <summary>
    ''' Returns Nothing for null or invalid input. Otherwise it returns a new instance made by
    ''' serializing and deserializing, so later edits by the caller do not reach the stored or
    ''' returned data.
    ''' </summary>
    Private Shared Function ValidCopy(data As BlockInterpolationParameters) As BlockInterpolationParameters
        If data Is Nothing Then Return Nothing
        Try
            data.Validate
            Return JsonSerializer.Deserialize(Of BlockInterpolationParameters)(
                JsonSerializer.Serialize(data))
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As System.Text.Json.JsonException
            Return Nothing
        Catch ex As OverflowException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a DepositInfo from the second reference so the first reference's Matches decides
    ''' equality. A missing side never matches.
    ''' </summary>
    Private Shared Function SameDeposit(first As RecMinDepositReference, second As RecMinDepositReference) As Boolean
        If first Is Nothing OrElse second Is Nothing Then Return False
        Return first.Matches(New RMFreeCore.Models.DepositInfo With {
            .Codigo = second.Codigo,
            .Nombre = second.Nombre,
            .TipoBd = second.TipoBd,
            .IdConnection = second.IdConnection,
            .BdGeodata = second.Database,
            .FileAccess = second.FileAccess
                            })
    End Function

    ''' <summary>
    ''' Returns the preferences of the supplied deposit. Without a deposit the most
    ''' recently used parameters are returned. Invalid stored parameters degrade to
    ''' the defaults.
    ''' </summary>
    Public Function Read(Optional deposit As RMFreeCore.Models.RecMinDepositReference = Nothing) As BlockInterpolationParameters
        ' Reading the file again inside the lock means a Save running at the same time is seen
        ' either fully or not at all.
        SyncLock Gate
            Dim stored = ReadStorage()
            If deposit IsNot Nothing Then
                ' LastOrDefault takes the newest matching entry. Save already removes older
                ' matches, but a hand-edited file could hold several.
                Dim depositParameters = stored.Deposits.LastOrDefault(Function(item) item IsNot Nothing AndAlso SameDeposit(item.Deposit, deposit))
                Dim parameters = ValidCopy(depositParameters?.Parameters)
                If parameters IsNot Nothing Then Return parameters
            End If
            ' Falls back to the last saved settings, then to defaults, when no deposit is given or
            ' its stored settings are missing or invalid.
            Return If(ValidCopy(stored.LastUsed), New BlockInterpolationParameters)
        End SyncLock
    End Function
    ''' <summary>
    ''' Stores the last used parameterization and associates it with the supplied
    ''' deposit. Negative category fields are normalized.
    ''' </summary>
    Public Sub Save(parameters As BlockInterpolationParameters, Optional deposit As RMFreeCore.Models.RecMinDepositReference = Nothing)
        Dim data = ValidCopy(parameters)
        If data Is Nothing Then Throw New ArgumentException("InvalidIdwOptions")
        ' Negative category fields are stored as 0, so -1 is saved as 0.
        data.Interpolation.CategoryField = Math.Max(0, data.Interpolation.CategoryField)
        SyncLock Gate
            Dim stored = ReadStorage()
            stored.LastUsed = data
            If deposit IsNot Nothing Then
                ' Drops earlier entries for the same deposit and any null entries, so each deposit
                ' keeps one record at the end of the list.
                stored.Deposits.RemoveAll(Function(item) item Is Nothing OrElse SameDeposit(item.Deposit, deposit))
                stored.Deposits.Add(New DepositParameters With {.Deposit = deposit, .Parameters = data})
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
            ' A unique temporary name keeps the real file unchanged until the finished JSON is
            ' moved over it.
            Dim temporaryPath = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(temporaryPath, JsonSerializer.Serialize(stored))
                ' Makes up to four attempts 25 ms apart. On the fourth attempt the When filters
                ' are false, so the exception reaches the caller.
                For attempt = 0 To 3
                    Try
                        FileMove(temporaryPath, _path, True)
                        Exit For
                    Catch ex As IO.IOException When attempt < 3
                        Thread.Sleep(25)
                    Catch ex As UnauthorizedAccessException When attempt < 3
                        Thread.Sleep(25)
                    End Try
                Next
            Finally
                ' Removes the temporary file whenever the move did not consume it, including when
                ' the write or the last attempt throws.
                If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resolves the deposit of an interpolation pair: the deposit of the drillhole
    ''' group's data source first, then the database project named by the block
    ''' group's data source.
    ''' </summary>
    Public Shared Function ResolveDeposit(project As ProyectoGeom, holeIndex As Integer, blockIndex As Integer, Optional deposits As IEnumerable(Of RMFreeCore.Models.DepositInfo) = Nothing) As RMFreeCore.Models.RecMinDepositReference
        ' The drillhole group's own deposit takes priority over anything from the block group.
        Dim holeContext = TryCast(project.Sondeos.Groups(holeIndex).DataSourceContext, SondeoDataSourceContext)
        If holeContext?.Deposit IsNot Nothing Then
            Return RecMinDepositReference.From(holeContext.Deposit)
        End If

        ' An out-of-range block index falls back to the project's default deposit.
        If blockIndex < 0 OrElse blockIndex >= project.Bloques.Groups.Count Then
            Return project.DefaultDeposit
        End If
        Dim blockContext = TryCast(project.Bloques.Groups(blockIndex).DataSourceContext, BlockDataSourceContext)
        Dim depositName = blockContext?.DatabaseInfo?.NombreProject

        ' Returns Nothing when the block source names no project.
        If String.IsNullOrWhiteSpace(depositName) Then Return Nothing
        If project.DefaultDeposit IsNot Nothing AndAlso
           String.Equals(project.DefaultDeposit.Nombre, depositName, StringComparison.OrdinalIgnoreCase) Then
            Return project.DefaultDeposit
        End If
        Try
            ' Uses the supplied deposits list, or loads one from the application data folder.
            ' Take(2) is enough to tell a unique name from an ambiguous one: one match is
            ' returned, while zero or two or more give Nothing.
            Dim matches = If(deposits, DepositsXmlReader.LoadDeposits(RMFreeCore.Common.RecMinPaths.AppDataPath)).
                Where(Function(item) String.Equals(item.Nombre, depositName, StringComparison.OrdinalIgnoreCase)).Take(2).ToArray()
            If matches.Length = 1 Then Return RecMinDepositReference.From(matches(0))
        Catch ex As XmlException
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' One saved entry that pairs a deposit reference with its parameters.
    ''' </summary>
    Private Class DepositParameters
        Public Property Deposit As RMFreeCore.Models.RecMinDepositReference
        Public Property Parameters As BlockInterpolationParameters
    End Class

    ''' <summary>
    ''' Root of the JSON file: the last saved settings plus the list of settings per deposit.
    ''' </summary>
    Private Class Storage
        Public Property LastUsed As BlockInterpolationParameters
        Public Property Deposits As New List(Of DepositParameters)
    End Class
End Class
