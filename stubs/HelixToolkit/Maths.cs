// A plain stand-in for the 3D renderer library (HelixToolkit), which can't be had here: its math types that
// 015 WpfRecMin uses (colours and rays).
using System.Numerics;

namespace HelixToolkit.Maths
{
    /// <summary>A colour of four float channels, 0..1.</summary>
    public struct Color4
    {
        public float Red, Green, Blue, Alpha;

        public Color4(float red, float green, float blue, float alpha)
        {
            Red = red; Green = green; Blue = blue; Alpha = alpha;
        }

        public Color4(float value) : this(value, value, value, value) { }

        public static readonly Color4 White = new Color4(1f, 1f, 1f, 1f);
        public static readonly Color4 Black = new Color4(0f, 0f, 0f, 1f);
    }

    /// <summary>A ray: a start point and a direction.</summary>
    public struct Ray
    {
        public Vector3 Position;
        public Vector3 Direction;

        public Ray(Vector3 position, Vector3 direction)
        {
            Position = position; Direction = direction;
        }
    }
}
