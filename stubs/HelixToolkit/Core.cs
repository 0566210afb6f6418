// A plain stand-in for the 3D renderer library (HelixToolkit.SharpDX core), which can't be had here: the
// geometry, texture, text and effects types 015 WpfRecMin uses. They hold what they are given; nothing is drawn.
// The effects manager holds a real Direct3D 11 device, made through the served SharpDX.Direct3D11 package.
using System;
using System.Collections.Generic;
using System.IO;
using System.Numerics;
using HelixToolkit.Maths;

namespace HelixToolkit.SharpDX
{
    /// <summary>Base of the geometries: positions and, for meshes and lines, indices.</summary>
    public abstract class Geometry3D
    {
        public Vector3Collection Positions { get; set; }
        public IntCollection Indices { get; set; }
        public Color4Collection Colors { get; set; }
        public object Tag { get; set; }
    }

    public class MeshGeometry3D : Geometry3D
    {
        public Vector3Collection Normals { get; set; }
        public Vector2Collection TextureCoordinates { get; set; }
    }

    public class LineGeometry3D : Geometry3D { }

    public class PointGeometry3D : Geometry3D { }

    /// <summary>A texture held as its encoded image bytes.</summary>
    public class TextureModel
    {
        public Stream CompressedStream { get; private set; }

        public static TextureModel Create(Stream stream) => new TextureModel { CompressedStream = stream };
    }

    public enum BillboardHorizontalAlignment { Left, Center, Right }

    public enum BillboardVerticalAlignment { Top, Center, Bottom }

    public enum CameraRotationMode { Turntable, Turnball, Trackball }

    public enum CameraMode { Inspect, WalkAround, FixedPosition }

    /// <summary>One text placed at a 3D origin.</summary>
    public class TextInfo
    {
        public TextInfo() { }
        public TextInfo(string text, Vector3 origin) { Text = text; Origin = origin; }
        public string Text { get; set; }
        public Vector3 Origin { get; set; }
        public Color4 Foreground { get; set; } = Color4.Black;
        public Color4 Background { get; set; }
        public float Scale { get; set; } = 1f;
        public float Angle { get; set; }
        public Vector2 Offset { get; set; }
        public BillboardHorizontalAlignment HorizontalAlignment { get; set; } = BillboardHorizontalAlignment.Center;
        public BillboardVerticalAlignment VerticalAlignment { get; set; } = BillboardVerticalAlignment.Center;
    }

    public class TextInfoExt : TextInfo
    {
        public float Size { get; set; }
        public string FontFamily { get; set; } = "Arial";
        public global::SharpDX.DirectWrite.FontWeight FontWeight { get; set; } = global::SharpDX.DirectWrite.FontWeight.Normal;
        public global::SharpDX.DirectWrite.FontStyle FontStyle { get; set; } = global::SharpDX.DirectWrite.FontStyle.Normal;
    }

    public abstract class BillboardBase : Geometry3D { }

    /// <summary>Many texts in one billboard geometry.</summary>
    public class BillboardText3D : BillboardBase
    {
        public List<TextInfo> TextInfo { get; } = new List<TextInfo>();
    }

    /// <summary>One text in one billboard geometry.</summary>
    public class BillboardSingleText3D : BillboardBase
    {
        public TextInfo TextInfo { get; set; } = new TextInfo();
        public string FontFamily { get; set; } = "Arial";
        public int FontSize { get; set; } = 12;
        public Color4 FontColor { get; set; } = Color4.Black;
        public global::SharpDX.DirectWrite.FontWeight FontWeight { get; set; } = global::SharpDX.DirectWrite.FontWeight.Normal;
        public global::SharpDX.DirectWrite.FontStyle FontStyle { get; set; } = global::SharpDX.DirectWrite.FontStyle.Normal;
        public BillboardHorizontalAlignment HorizontalAlignment { get; set; } = BillboardHorizontalAlignment.Center;
        public BillboardVerticalAlignment VerticalAlignment { get; set; } = BillboardVerticalAlignment.Center;
    }

    /// <summary>One image (a PNG stream) shown as a billboard at a 3D centre; the stand-in keeps the stream and draws nothing.</summary>
    public class BillboardSingleImage3D : BillboardBase
    {
        public BillboardSingleImage3D(Stream image) { Image = image; }
        public Stream Image { get; }
        public Vector3 Center { get; set; }
        public BillboardHorizontalAlignment HorizontalAlignment { get; set; } = BillboardHorizontalAlignment.Center;
        public BillboardVerticalAlignment VerticalAlignment { get; set; } = BillboardVerticalAlignment.Center;
    }

    /// <summary>Texts drawn into one bitmap billboard; the stand-in keeps the texts and draws no bitmap.</summary>
    public class BillboardImage3D : BillboardBase
    {
        public List<TextInfoExt> Texts { get; } = new List<TextInfoExt>();
    }

    public static class BitmapExtensions
    {
        public static BillboardImage3D ToBillboardImage3D(this IEnumerable<TextInfoExt> items, EffectsManager manager, int width = 0, int height = 0, bool predictSize = false)
        {
            var billboard = new BillboardImage3D();
            billboard.Texts.AddRange(items);
            return billboard;
        }
    }

    /// <summary>Per-instance parameters of an instanced mesh.</summary>
    public struct InstanceParameter
    {
        public Color4 DiffuseColor { get; set; }
        public Color4 EmissiveColor { get; set; }
        public Vector2 TexCoordOffset { get; set; }
    }

    /// <summary>The renderer's device and effects: the stand-in holds the Direct3D 11 device (made through SharpDX)
    /// on the adapter it is given, and no effects. Where no Direct3D 11 can be had, making the device throws.</summary>
    public class EffectsManager : IDisposable
    {
        public int AdapterIndex { get; protected set; }
        public global::SharpDX.Direct3D11.Device Device { get; protected set; }
        public virtual void Dispose()
        {
            Device?.Dispose();
            Device = null;
        }
    }

    public class DefaultEffectsManager : EffectsManager
    {
        private const global::SharpDX.Direct3D11.DeviceCreationFlags Flags = global::SharpDX.Direct3D11.DeviceCreationFlags.BgraSupport;

        /// <summary>A device on the default hardware adapter.</summary>
        public DefaultEffectsManager()
        {
            Device = new global::SharpDX.Direct3D11.Device(global::SharpDX.Direct3D.DriverType.Hardware, Flags);
        }

        /// <summary>A device on the DXGI adapter of that index.</summary>
        public DefaultEffectsManager(int adapterIndex)
        {
            AdapterIndex = adapterIndex;
            using (var factory = new global::SharpDX.DXGI.Factory1())
            using (var adapter = factory.GetAdapter1(adapterIndex))
                Device = new global::SharpDX.Direct3D11.Device(adapter, Flags);
        }
    }

    public static class Converter
    {
        public static MeshGeometry3D ToMeshGeometry3D(HelixToolkit.Geometry.MeshBuilder builder) => builder.ToMesh();
    }
}

namespace HelixToolkit.SharpDX.Shaders
{
    /// <summary>Texture samplers: linear filtering with anisotropy 4, wrapping.</summary>
    public static class DefaultSamplers
    {
        public static readonly global::SharpDX.Direct3D11.SamplerStateDescription LinearSamplerWrapAni4 = new global::SharpDX.Direct3D11.SamplerStateDescription
        {
            Filter = global::SharpDX.Direct3D11.Filter.Anisotropic,
            AddressU = global::SharpDX.Direct3D11.TextureAddressMode.Wrap,
            AddressV = global::SharpDX.Direct3D11.TextureAddressMode.Wrap,
            AddressW = global::SharpDX.Direct3D11.TextureAddressMode.Wrap,
            MaximumAnisotropy = 4,
            MaximumLod = float.MaxValue,
        };
    }
}

namespace HelixToolkit.SharpDX.Utilities
{
    public class RelayExceptionEventArgs : EventArgs
    {
        public RelayExceptionEventArgs(Exception exception) { Exception = exception; }
        public Exception Exception { get; }
        public bool Handled { get; set; }
    }
}
