' Loads the window's XAML markup into this partial MainWindow class once, by passing a relative
' component resource URI to Application.LoadComponent and using a flag to ignore repeated calls.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports HelixToolkit
Imports HelixToolkit.Wpf.SharpDX
Imports OreControl.Api
Imports QuavaRex.BlockReports
Imports QuavaRex.Dxf
Imports GalvaRo
Imports GarmeRen
Imports DalleTo
Imports SharpDX
Imports Quaternion = System.Windows.Media.Quaternion

Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set before loading, so a second InitializeComponent call returns at once instead of loading
    ''' the markup again.
    ''' </summary>
    Private _contentLoaded As Boolean

    '''<summary>
    ''' InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "9.0.20.0")>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/WpfRecMin;V0.3.0.2;component/mainwindow.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
