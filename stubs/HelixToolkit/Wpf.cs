// A plain stand-in for the 3D renderer library (HelixToolkit.Wpf.SharpDX), which can't be had here: the WPF
// viewport, scene elements, cameras, lights and materials 015 WpfRecMin uses. The viewport is an empty control:
// it keeps its items, camera and settings, and draws nothing.
using System;
using System.Collections.Generic;
using System.Numerics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Media.Media3D;
using HelixToolkit.Maths;
using HelixToolkit.SharpDX;
using HelixToolkit.SharpDX.Utilities;
using CullMode = global::SharpDX.Direct3D11.CullMode;
using FillMode = global::SharpDX.Direct3D11.FillMode;
using Geometry3D = HelixToolkit.SharpDX.Geometry3D;

namespace HelixToolkit.Wpf.SharpDX
{
    public abstract class Camera
    {
        public Point3D Position { get; set; }
        public Vector3D LookDirection { get; set; } = new Vector3D(0, 0, -1);
        public Vector3D UpDirection { get; set; } = new Vector3D(0, 0, 1);

        /// <summary>Nothing is animated in the stand-in.</summary>
        public void StopAnimation() { }
    }

    public abstract class ProjectionCamera : Camera
    {
        public double NearPlaneDistance { get; set; } = 0.001;
        public double FarPlaneDistance { get; set; } = double.PositiveInfinity;
        /// <summary>
        /// This flag is stored but never read here, so the view and projection matrices below are
        /// always right-handed. The library's camera builds left-handed matrices when it is set.
        /// </summary>
        public bool CreateLeftHandSystem { get; set; }

        /// <summary>The view matrix (right-handed, row vectors) of the camera's position, direction and up.</summary>
        public Matrix4x4 CreateViewMatrix()
        {
            var eye = new Vector3((float)Position.X, (float)Position.Y, (float)Position.Z);
            var look = new Vector3((float)LookDirection.X, (float)LookDirection.Y, (float)LookDirection.Z);
            return Matrix4x4.CreateLookAt(eye, eye + look, new Vector3((float)UpDirection.X, (float)UpDirection.Y, (float)UpDirection.Z));
        }

        public abstract Matrix4x4 CreateProjectionMatrix(double aspectRatio);

        protected float Far => double.IsInfinity(FarPlaneDistance) ? 1e7f : (float)FarPlaneDistance;
    }

    public class PerspectiveCamera : ProjectionCamera
    {
        public double FieldOfView { get; set; } = 45;

        public override Matrix4x4 CreateProjectionMatrix(double aspectRatio) =>
            Matrix4x4.CreatePerspectiveFieldOfView((float)(FieldOfView * Math.PI / 180), (float)aspectRatio, (float)NearPlaneDistance, Far);
    }

    public class OrthographicCamera : ProjectionCamera
    {
        public double Width { get; set; } = 10;

        public override Matrix4x4 CreateProjectionMatrix(double aspectRatio) =>
            Matrix4x4.CreateOrthographic((float)Width, (float)(Width / aspectRatio), (float)NearPlaneDistance, Far);
    }

    public abstract class Material { }

    public class PhongMaterial : Material
    {
        public Color4 DiffuseColor { get; set; } = Color4.White;
        public Color4 AmbientColor { get; set; }
        public Color4 SpecularColor { get; set; }
        public Color4 EmissiveColor { get; set; }
        public float SpecularShininess { get; set; } = 1f;
        public TextureModel DiffuseMap { get; set; }
        public global::SharpDX.Direct3D11.SamplerStateDescription DiffuseMapSampler { get; set; }
        public float VertexColorBlendingFactor { get; set; }
    }

    public class DiffuseMaterial : Material
    {
        public Color4 DiffuseColor { get; set; } = Color4.White;
        public TextureModel DiffuseMap { get; set; }
        public global::SharpDX.Direct3D11.SamplerStateDescription DiffuseMapSampler { get; set; }
        public float VertexColorBlendingFactor { get; set; }
    }

    /// <summary>Base of everything placed in the viewport.</summary>
    public abstract class Element3D : FrameworkContentElement
    {
        /// <summary>
        /// Every property in these classes is a plain CLR property, not a dependency property as in
        /// the library. So none of them can be bound, styled or animated from XAML.
        /// </summary>
        public Visibility Visibility { get; set; } = Visibility.Visible;
        public bool IsHitTestVisible { get; set; } = true;
        public bool IsRendering { get; set; } = true;
        public Transform3D Transform { get; set; }
    }

    public abstract class GeometryModel3D : Element3D
    {
        public Geometry3D Geometry { get; set; }
        public CullMode CullMode { get; set; } = CullMode.None;
        public FillMode FillMode { get; set; } = FillMode.Solid;
        public int DepthBias { get; set; }
        public bool IsTransparent { get; set; }
    }

    public class MeshGeometryModel3D : GeometryModel3D
    {
        public Material Material { get; set; }
    }

    public class InstancingMeshGeometryModel3D : MeshGeometryModel3D
    {
        public IList<Matrix4x4> Instances { get; set; }
        public IList<InstanceParameter> InstanceParamArray { get; set; }
    }

    public class LineGeometryModel3D : GeometryModel3D
    {
        public Color Color { get; set; } = Colors.Black;
        public double Thickness { get; set; } = 1;
        public double Smoothness { get; set; }
    }

    public enum PointFigure { Rect, Ellipse, Cross }

    public class PointGeometryModel3D : GeometryModel3D
    {
        public Color Color { get; set; } = Colors.Black;
        public Size Size { get; set; } = new Size(1, 1);
        public PointFigure Figure { get; set; }
        public bool EnableColorBlending { get; set; }
        public double BlendingFactor { get; set; }
    }

    public class BillboardTextModel3D : GeometryModel3D
    {
        public bool FixedSize { get; set; } = true;
    }

    public abstract class Light3D : Element3D
    {
        public Color Color { get; set; } = Colors.White;
    }

    public class AmbientLight3D : Light3D { }

    public class DirectionalLight3D : Light3D
    {
        public Vector3D Direction { get; set; } = new Vector3D(0, 0, -1);
    }

    /// <summary>Conversions between WPF 3D values and the renderer's vectors.</summary>
    public static class VectorExtensions
    {
        public static Vector3 ToVector3(this Vector3D vector) => new Vector3((float)vector.X, (float)vector.Y, (float)vector.Z);
    }

    /// <summary>The surface the viewport renders to.</summary>
    public interface IRenderHost
    {
        bool IsRendering { get; }
        float DpiScale { get; set; }
        double ActualWidth { get; }
        double ActualHeight { get; }
        void Resize(int width, int height);
        void UpdateAndRender();
    }

    /// <summary>One hit of a pick ray.</summary>
    public class HitTestResult
    {
        public bool IsValid { get; set; }
        public Vector3 PointHit { get; set; }
        public Vector3 NormalAtHit { get; set; }
        public double Distance { get; set; }
        public object ModelHit { get; set; }
    }

    /// <summary>Mouse event on a scene element, with the element hit.</summary>
    public class Mouse3DEventArgs : RoutedEventArgs
    {
        public Mouse3DEventArgs(object hitTestResult, Point position, Viewport3DX viewport = null, System.Windows.Input.InputEventArgs originalInputEventArgs = null)
        {
            HitTestResult = hitTestResult; Position = position; Viewport = viewport; OriginalInputEventArgs = originalInputEventArgs;
        }
        public System.Windows.Input.InputEventArgs OriginalInputEventArgs { get; }
        public object HitTestResult { get; }
        public Point Position { get; }
        public Viewport3DX Viewport { get; }
    }

    /// <summary>The viewport control: keeps items, camera and options; renders nothing.</summary>
    public class Viewport3DX : ItemsControl, IDisposable
    {
        public event RoutedEventHandler MouseDown3D, MouseUp3D, MouseMove3D;
        protected override void OnMouseDown(System.Windows.Input.MouseButtonEventArgs e) { base.OnMouseDown(e); MouseDown3D?.Invoke(this, new Mouse3DEventArgs(null, e.GetPosition(this), this, e)); }
        protected override void OnMouseUp(System.Windows.Input.MouseButtonEventArgs e) { base.OnMouseUp(e); MouseUp3D?.Invoke(this, new Mouse3DEventArgs(null, e.GetPosition(this), this, e)); }
        protected override void OnMouseMove(System.Windows.Input.MouseEventArgs e) { base.OnMouseMove(e); MouseMove3D?.Invoke(this, new Mouse3DEventArgs(null, e.GetPosition(this), this, e)); }
        public Camera Camera { get; set; } = new PerspectiveCamera();
        public EffectsManager EffectsManager { get; set; }
        public Color BackgroundColor { get; set; } = Colors.White;
        public Vector3D ModelUpDirection { get; set; } = new Vector3D(0, 1, 0);
        public bool ShowCoordinateSystem { get; set; }
        public bool ShowFrameRate { get; set; }
        public bool ShowViewCube { get; set; } = true;
        public bool IsZoomEnabled { get; set; } = true;
        public bool ZoomAroundMouseDownPoint { get; set; }
        public double ZoomSensitivity { get; set; } = 1;
        public double ZoomDistanceLimitNear { get; set; } = 0.001;
        public double ZoomDistanceLimitFar { get; set; } = double.PositiveInfinity;
        public bool EnableRenderFrustum { get; set; } = true;
        public CameraMode CameraMode { get; set; }
        public CameraRotationMode CameraRotationMode { get; set; }
        public string CoordinateSystemLabelX { get; set; } = "X";
        public string CoordinateSystemLabelY { get; set; } = "Y";
        public string CoordinateSystemLabelZ { get; set; } = "Z";

        /// <summary>
        /// Neither event is ever raised here. The library's viewport raises them when rendering
        /// throws and when the camera changes.
        /// </summary>
        public event EventHandler<RelayExceptionEventArgs> RenderExceptionOccurred;
        public event RoutedEventHandler CameraChanged;

        /// <summary>The render host; the stand-in has none, so captures report that nothing renders.</summary>
        public IRenderHost RenderHost => null;

        /// <summary>
        /// Both methods do nothing here, since nothing is redrawn and no camera spins. In the
        /// library they request a new frame and stop a spinning camera.
        /// </summary>
        public void InvalidateRender() { }
        public void StopSpin() { }

        /// <summary>Nothing is rendered: no bitmap.</summary>
        public BitmapSource RenderBitmap() => null;

        /// <summary>Nothing is drawn, so nothing is hit.</summary>
        public IList<HitTestResult> FindHits(Point position) => new List<HitTestResult>();

        private bool ViewProjection(out Matrix4x4 matrix)
        {
            matrix = Matrix4x4.Identity;
            if (!(Camera is ProjectionCamera camera) || ActualWidth <= 0 || ActualHeight <= 0) return false;
            matrix = camera.CreateViewMatrix() * camera.CreateProjectionMatrix(ActualWidth / ActualHeight);
            return true;
        }

        /// <summary>The screen position of a scene point.</summary>
        public Vector2 Project(Vector3 point)
        {
            if (!ViewProjection(out var matrix)) return Vector2.Zero;
            var clip = Vector4.Transform(new Vector4(point, 1f), matrix);
            return new Vector2((float)((clip.X / clip.W + 1) / 2 * ActualWidth), (float)((1 - clip.Y / clip.W) / 2 * ActualHeight));
        }

        /// <summary>The ray from the near plane through a screen position.</summary>
        public bool UnProject(Vector2 position, out Ray ray)
        {
            ray = default;
            if (!ViewProjection(out var matrix) || !Matrix4x4.Invert(matrix, out var inverse)) return false;
            float x = (float)(2 * position.X / ActualWidth - 1), y = (float)(1 - 2 * position.Y / ActualHeight);
            var near = Vector4.Transform(new Vector4(x, y, 0f, 1f), inverse);
            var far = Vector4.Transform(new Vector4(x, y, 1f, 1f), inverse);
            var start = new Vector3(near.X, near.Y, near.Z) / near.W;
            ray = new Ray(start, Vector3.Normalize(new Vector3(far.X, far.Y, far.Z) / far.W - start));
            return true;
        }

        /// <summary>Where the ray through a screen position meets a plane.</summary>
        public bool UnProjectOnPlane(Vector2 position, Vector3 planePosition, Vector3 planeNormal, out Vector3 intersection)
        {
            intersection = default;
            if (!UnProject(position, out var ray)) return false;
            float denominator = Vector3.Dot(planeNormal, ray.Direction);
            if (Math.Abs(denominator) < 1e-12f) return false;
            intersection = ray.Position + ray.Direction * (Vector3.Dot(planeNormal, planePosition - ray.Position) / denominator);
            return true;
        }

        public void Dispose() { }
    }
}
