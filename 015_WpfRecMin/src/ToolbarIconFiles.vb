' Finds, loads and sizes toolbar icons stored as WPF resources in this assembly, and also builds
' one vector icon in code. ResolvePath tries candidate file names in order and checks each with
' Exists, which opens the resource URI built by ResourceUri. Load reads the chosen resource into a
' frozen Bgra32 bitmap after passing its pixels through ToolbarIconPixels.Prepare. Dark mode
' affects both which file is picked and the flag passed to Prepare. A fixed list of "_dark_" files
' always gets that flag as False.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Resources
Imports RMFreeCore.Common

Public NotInheritable Class ToolbarIconLoader
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Candidates are tried in this order: dark at the requested size, normal at the requested
    ''' size, dark at 20, then normal at 20. For example, "open" at size 32 in dark mode tries
    ''' "/Images/open_dark_32.png" first and "/Images/open_20.png" last. When none exists, the
    ''' normal 20 path is still returned, so Load then throws FileNotFoundException.
    ''' </summary>
    Public Shared Function ResolvePath(name As String, size As Integer, darkMode As Boolean) As String
        Dim candidates As New List(Of String)()
        If darkMode Then
            candidates.Add(String.Format("/Images/{0}_dark_{1}.png", name, size))
        End If
        candidates.Add(String.Format("/Images/{0}_{1}.png", name, size))
        If darkMode Then
            candidates.Add(String.Format("/Images/{0}_dark_20.png", name))
        End If
        candidates.Add(String.Format("/Images/{0}_20.png", name))
        Return If(candidates.FirstOrDefault(Function(path) Exists(path)), String.Format("/Images/{0}_20.png", name))
    End Function

    Public Shared Sub SetIconSize(content As Object, size As Integer)
        Dim element = TryCast(content, FrameworkElement)
        ' TypeOf on Nothing is False, so null content and non-element content are left unchanged.
        If TypeOf element Is Image OrElse TypeOf element Is Viewbox Then
            element.Width = size
            element.Height = size
        End If
    End Sub

    Private Shared Function ResourceUri(path As String) As Uri
        Dim assemblyName = GetType(ToolbarIconLoader).Assembly.GetName().Name
        ' For example, "/Images/a_20.png" in assembly X becomes "/X;component/Images/a_20.png".
        Return New Uri("/" & assemblyName & ";component/" & path.TrimStart("/"c), UriKind.Relative)
    End Function

    Public Shared Function Exists(path As String) As Boolean
        Try
            ' The stream is opened only to test that the resource is there, and it is closed at
            ' once. Only IOException counts as missing; any other exception reaches the caller.
            Dim resource = Application.GetResourceStream(ResourceUri(path))
            If resource Is Nothing Then Return False
            resource.Stream.Dispose()
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Public Shared Function Load(path As String, darkMode As Boolean) As BitmapSource
        Dim resource = Application.GetResourceStream(ResourceUri(path))
        If resource Is Nothing Then Throw New FileNotFoundException("Toolbar icon resource not found: " & path)

        Dim image As New BitmapImage()
        Using stream = resource.Stream
            image.BeginInit()
            ' OnLoad decodes the whole image during EndInit, so the Using block can close the
            ' stream afterwards.
            image.CacheOption = BitmapCacheOption.OnLoad
            image.StreamSource = stream
            image.EndInit()
        End Using

        ' Bgra32 uses 4 bytes per pixel, which matches the buffer length and the stride of
        ' width*4.
        Dim bitmap As New FormatConvertedBitmap(image, PixelFormats.Bgra32, Nothing, 0)

        Dim pixels(bitmap.PixelWidth * bitmap.PixelHeight * 4 - 1) As Byte
        bitmap.CopyPixels(pixels, bitmap.PixelWidth * 4, 0)
        Dim name = System.IO.Path.GetFileName(path)
        ' Matching uses the file-name prefix plus "_dark_", so for example "totsave_dark_24.png"
        ' keeps its colours.
        Dim keepColor = {"open_rmrx", "totsave", "rmrx_save", "rmrxcopy", "rmrxpaste", "notasave", "notaborra", "notacopy"}.Any(Function(part) name.StartsWith(part & "_dark_", StringComparison.OrdinalIgnoreCase))
        pixels = ToolbarIconPixels.Prepare(pixels, bitmap.PixelWidth, bitmap.PixelHeight, darkMode AndAlso Not keepColor)
        Dim source = BitmapSource.Create(bitmap.PixelWidth, bitmap.PixelHeight, bitmap.DpiX, bitmap.DpiY, PixelFormats.Bgra32, Nothing, pixels, bitmap.PixelWidth * 4)
        ' Freezing makes the bitmap immutable and usable from any thread.
        source.Freeze()
        Return source
    End Function
End Class

Public NotInheritable Class UnitActivityToolbarIcon
    Public Shared Function Create(invert As Boolean) As ImageSource
        Dim group As New DrawingGroup()
        ' The transparent 24x24 rectangle fixes the drawing bounds, so every stroke shares the
        ' same 24x24 frame.
        group.Children.Add(New GeometryDrawing(Brushes.Transparent, Nothing, New RectangleGeometry(New Rect(0, 0, 24, 24))))
        Dim pen As New Pen(If(invert, Brushes.DodgerBlue, Brushes.MediumSeaGreen), 2.4) With {
            .StartLineCap = PenLineCap.Round,
            .EndLineCap = PenLineCap.Round,
            .LineJoin = PenLineJoin.Round
        }
        ' The invert flag chooses both the pen colour and the path data.
        group.Children.Add(New GeometryDrawing(Nothing, pen, Geometry.Parse(If(invert, "M3,7 L20,7 M15,2 L20,7 L15,12 M21,17 L4,17 M9,12 L4,17 L9,22", "M3,7 L7,11 L15,3 M7,17 L12,22 L22,11"))))
        group.Freeze()
        Dim image As New DrawingImage(group)
        image.Freeze()
        Return image
    End Function
End Class
