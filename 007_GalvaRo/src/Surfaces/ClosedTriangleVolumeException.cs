using System;
using System.Collections.Generic;
using System.Linq;

namespace GalvaRo.Surfaces
{
    /// <summary>Reports a closed triangle volume that failed validation, with the offending faces.</summary>
    public sealed class ClosedTriangleVolumeException : ArgumentException
    {
        /// <summary>Gets the distinct, ordered indices of the offending faces.</summary>
        public int[] FaceIndices { get; }
        /// <summary>Gets the distinct failure reasons.</summary>
        public string[] Reasons { get; }

        public ClosedTriangleVolumeException(string code, IEnumerable<int> faceIndices, IEnumerable<string> reasons = null) : base(code)
        {
            // Duplicate face indices are dropped and the rest are sorted ascending.
            FaceIndices = faceIndices.Distinct().Order().ToArray();
            // When no reasons are given, the code itself becomes the single reason.
            Reasons = (reasons ?? [code]).Distinct().ToArray();
        }
    }
}
