' Declares helper types for the 3D viewport control and a few standalone helpers. It holds event
' delegate signatures, a 2D bounds structure, and enums for the lighting mode and the section-tool
' steps. It also holds a converter that turns True into a blue highlight brush, an attached
' boolean property for marking color swatches, and a container that groups selected tree nodes by
' kind with emptiness checks. In the shown code these helpers do not reference one another.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Forms
Imports WpfRecMin.ViewModels
Imports Microsoft.Win32
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.Geometry
Imports HelixToolkit.Maths
Imports QuavaRex.Dxf.Dxf
Imports SysaNex.OreControl.Hidrologia
Imports MelviLor
Imports MelviLor.GeometryUtils
Imports GalvaRo.Capas
Imports GalvaRo.Lines
Imports GarmeRen
Imports WpfRecMin.Labels
Imports HelixToolkit
Imports SharpDX.Direct3D
Imports System.Windows.Media.Animation


Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl
#Region "Eventos"

    ''' <summary>
    ''' Fires when the orbit state changes: true = orbiting, false = paused.
    ''' </summary>
    Public Delegate Sub AutoOrbitStateChangedEventHandler()
    ''' <summary>
    ''' Like the orbit delegate, this takes no arguments, so a handler learns only that the state
    ''' changed, not what the new state is.
    ''' </summary>
    Public Delegate Sub PanStateChangedEventHandler()
    Public Delegate Sub MeasurementStateChangedEventHandler()
    Public Delegate Sub SectionMessageEventHandler(message As String)
    Public Delegate Sub SectionToolStateChangedEventHandler()
    Public Delegate Sub BenchedSurfaceSelectionCanceledEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub BenchedSurfaceStartSelectedEventHandler(sender As Object, request As BenchedSurfaceStartRequest)
    Public Delegate Sub MouseWorldChangedEventHandler(x As Double,
                               y As Double,
                               z As Double,
                               view As TipoVista,
                               snapped As Boolean)
    Public Delegate Sub NoteRequestedEventHandler(position As GarmeRen.Point3D)

#End Region

#Region "Snap"
    ''' <summary>
    ''' HasData tells an empty box apart from one that really spans zero. A default instance has all
    ''' four coordinates at zero and HasData False.
    ''' </summary>
    Private Structure Bounds2D
        Public MinX As Double
        Public MinY As Double
        Public MaxX As Double
        Public MaxY As Double
        Public HasData As Boolean
    End Structure

#End Region
    ''' <summary>
    ''' ColorTecnico is the first member, so it is the value an uninitialized field of this enum
    ''' holds.
    ''' </summary>
    Private Enum ModoIluminacion3D
        ColorTecnico
        TexturaFoto
    End Enum
    ''' <summary>
    ''' The members run Off, then a ready and a drag step for the axis, then the same pair for the
    ''' width. Off is the default value.
    ''' </summary>
    Private Enum SectionStep3D
        Off
        AxisReady
        AxisDrag
        WidthReady
        WidthDrag
    End Enum

End Class
''' <summary>
''' Simple converter that maps a boolean "IsSelectedItem" into
''' a highlight brush for swatch buttons.
''' </summary>
Public Class BoolToSelectionBrush
    Implements IValueConverter

    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As Globalization.CultureInfo) As Object _
                        Implements IValueConverter.Convert

        ' Because of the TypeOf check, Nothing, a non-boolean value and False all fall through to
        ' Transparent. True yields an opaque brush with ARGB 255, 51, 153, 255.
        If TypeOf value Is Boolean AndAlso DirectCast(value, Boolean) Then
            ' A new brush is built on each call rather than reusing one shared instance.
            Return New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 51, 153, 255))
        End If
        Return Brushes.Transparent
    End Function

    Public Function ConvertBack(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As Globalization.CultureInfo) _
                            As Object _
                        Implements IValueConverter.ConvertBack
        ' Any binding that pushes a value from the target back to the source through this
        ' converter throws, so it only works in one-way bindings.
        Throw New NotImplementedException()
    End Function
End Class

Public Class SwatchHelper
    ''' <summary>
    ''' The default is False, so any element that never sets it reads as not a swatch.
    ''' </summary>
    Public Shared ReadOnly IsColorSwatchProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "IsColorSwatch",
            GetType(Boolean),
            GetType(SwatchHelper),
            New PropertyMetadata(False))

    ' setter/getter as usual
    Public Shared Sub SetIsColorSwatch(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsColorSwatchProperty, value)
    End Sub
    Public Shared Function GetIsColorSwatch(obj As DependencyObject) As Boolean
        ' When the property is unset, this returns the metadata default False.
        Return CType(obj.GetValue(IsColorSwatchProperty), Boolean)
    End Function
End Class

''' <summary>
''' Each list may be Nothing, and the Has properties treat Nothing the same as an empty list.
''' </summary>
Public Class TreeSelectionSummary

    ''' <summary>
    ''' Count is set separately, and nothing here keeps it in step with the sizes of the lists.
    ''' </summary>
    Property Count As Integer
    Property SelectedNodes As List(Of NodeVM)
    Property Puntos As List(Of NodeVM)
    Property Superficies As List(Of NodeVM)
    Property Triangulos As List(Of NodeVM)
    Property Rasters As List(Of NodeVM)


    ReadOnly Property HasPuntos As Boolean
        Get
            Return Puntos IsNot Nothing AndAlso Puntos.Count > 0
        End Get
    End Property

    ReadOnly Property HasSuperficies As Boolean
        Get
            Return Superficies IsNot Nothing AndAlso Superficies.Count > 0
        End Get
    End Property

    ReadOnly Property HasTriangulos As Boolean
        Get
            Return Triangulos IsNot Nothing AndAlso Triangulos.Count > 0
        End Get
    End Property

    ReadOnly Property HasRasters As Boolean
        Get
            Return Rasters IsNot Nothing AndAlso Rasters.Count > 0
        End Get
    End Property

End Class
