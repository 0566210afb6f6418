' Starts the WPF process: it sets the application base directory and answers a command-line
' package check without any UI. It then initializes localization and user storage, requires the
' license dialog, installs crash logging, creates the GPU effects manager and shows the main
' window. Fatal storage errors and a declined license end the process with code 1, while a bad
' catalog or a recovery store that fails to start only shows a warning and start-up continues.
' OnExit releases the recovery store, the license session and the effects manager in that order.
Imports System.Threading.Tasks
Imports System.Windows
Imports RMFreeCore.Common

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Created once in OnStartup after the license is accepted and disposed in OnExit; it is
    ''' Nothing before and after that.
    ''' </summary>
    Public Shared GlobalEffectsManager As HelixToolkit.SharpDX.DefaultEffectsManager

    ''' <summary>
    ''' Set by the process and dispatcher crash handlers; an unobserved task exception is only
    ''' logged and leaves it False.
    ''' </summary>
    Public Shared UnexpectedShutdown As Boolean

    Protected Overrides Sub OnStartup(ByVal e As StartupEventArgs)
        Dim processPath As String = Process.GetCurrentProcess().MainModule.FileName
        ' Skipped when the process is the dotnet host; otherwise AppContext.BaseDirectory, used
        ' below for the localization folder, reports the executable's folder with a trailing
        ' separator.
        If Not String.IsNullOrWhiteSpace(processPath) AndAlso Not String.Equals(IO.Path.GetFileNameWithoutExtension(processPath), "dotnet", StringComparison.OrdinalIgnoreCase) Then
            AppDomain.CurrentDomain.SetData("APP_CONTEXT_BASE_DIRECTORY", IO.Path.GetDirectoryName(processPath) & IO.Path.DirectorySeparatorChar)
        End If
        ' Exactly two arguments, e.g. --portable-check followed by a path, run the check and exit
        ' with its returned code before localization, storage or any window is set up.
        If e.Args.Length = 2 AndAlso e.Args(0) = "--portable-check" Then
            MyBase.OnStartup(e)
            Shutdown(PortablePackageCheck.Run(e.Args(1)))
            Return
        End If

        MyBase.OnStartup(e)
        Forms.Application.EnableVisualStyles()
        Forms.Application.SetCompatibleTextRenderingDefault(False)
        ' A blank Cultura setting falls back to es-ES.
        RMFreeCore.Localization.LocalizationService.Initialize(If(String.IsNullOrWhiteSpace(My.Settings.Cultura), "es-ES", My.Settings.Cultura), IO.Path.Combine(AppContext.BaseDirectory, "Resources", "Localization"))
        Try
            Dim storage As RecMinUserStorage = RecMinUserStorage.Default
            storage.Initialize()
            ' These calls run inside the Try, so an InvalidDataException from them only warns,
            ' while I/O or access errors stop the process with code 1; other exceptions are not
            ' caught here.
            PitConfiguration.TemplateFile(Nothing)
            Dim templates As New QuavaRex.BlockReports.ReportTemplateStore(Nothing, Nothing, Nothing, Nothing, storage)
            templates.List()
        Catch ex As IO.InvalidDataException
            MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("MainWindow", "UserData.InvalidCatalog"), "RecMin X")
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("MainWindow", "UserData.Unavailable", ex.Message), "RecMin X")
            Shutdown(1)
            Return
        End Try
        Dim migrationWarnings As String() = RecMinUserStorage.Default.MigrationWarnings
        If migrationWarnings.Length > 0 Then
            Dim root As String = RecMinUserStorage.Default.Root
            ' Overwrites any earlier Migracion.log in the storage root with the current warnings.
            IO.File.WriteAllLines(IO.Path.Combine(root, "Migracion.log"), migrationWarnings)
            MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("MainWindow", "UserData.MigrationWarnings", root), "RecMin X")
        End If
        Dim licenseWindow As New PreviewLicenseWindow(LicenseSession.Service)
        ' ShowDialog returns False or Nothing when the license is not accepted, and both end the
        ' process.
        If Not licenseWindow.ShowDialog() Then
            Shutdown(1)
            Return
        End If
        Try
            ' If the recovery store cannot start, none of the handlers below are installed, and
            ' start-up continues after a message.
            Dim projectRecovery As RecoveryStore = RecoveryStore.StartDefault()
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(ByVal sender As Object, ByVal failure As UnhandledExceptionEventArgs)
                                                                       UnexpectedShutdown = True
                                                                       projectRecovery.Log("Unhandled process exception; terminating=" & failure.IsTerminating, TryCast(failure.ExceptionObject, Exception))
                                                                   End Sub
            AddHandler DispatcherUnhandledException, Sub(ByVal sender As Object, ByVal failure As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
                                                         UnexpectedShutdown = True
                                                         projectRecovery.Log("Unhandled UI exception", failure.Exception)
                                                     End Sub
            AddHandler TaskScheduler.UnobservedTaskException, Sub(ByVal sender As Object, ByVal failure As UnobservedTaskExceptionEventArgs)
                                                                  projectRecovery.Log("Unobserved task exception", failure.Exception)
                                                              End Sub
            ' Makes Windows Forms rethrow its exceptions instead of showing its own error dialog,
            ' so failures reach the handlers above.
            Forms.Application.SetUnhandledExceptionMode(Forms.UnhandledExceptionMode.ThrowException)
        Catch ex As Exception
            MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("ProjectRecovery", "Unavailable", ex.Message), "RecMin X")
        End Try
        GlobalEffectsManager = GpuRenderingSelection.CreateEffectsManager()
        ' The null-conditional calls make this do nothing when the recovery store failed to start.
        RecoveryStore.Current?.Log($"Graphics: adapter={GpuRenderingSelection.Current?.Name}; fallback={GpuRenderingSelection.UsedFallback}; details={GpuRenderingSelection.FailureDetails}", Nothing)
        Dim mainView As New MainWindow()
        MainWindow = mainView
        ' From here on the application ends when the main window closes.
        ShutdownMode = ShutdownMode.OnMainWindowClose
        mainView.Show()
    End Sub
    Protected Overrides Sub OnExit(ByVal e As ExitEventArgs)
        RecoveryStore.Current?.Dispose()
        LicenseSession.Stop()
        ' Cleared after disposal so the shared field never holds a disposed manager.
        If GlobalEffectsManager IsNot Nothing Then
            GlobalEffectsManager.Dispose()
            GlobalEffectsManager = Nothing
        End If
        MyBase.OnExit(e)
    End Sub
End Class
