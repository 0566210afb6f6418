// A plain stand-in for the two Direct3D 9 types (SharpDX.Direct3D9, not served) that 015 WpfRecMin's GPU
// selection uses to check an adapter against the WPF presentation path. With no Direct3D here it lists no adapters.
using System;

namespace SharpDX.Direct3D9
{
    public class Direct3DEx : IDisposable
    {
        public int AdapterCount => 0;

        public long GetAdapterLuid(int adapter) => throw new ArgumentOutOfRangeException(nameof(adapter));

        public void Dispose() { }
    }
}
