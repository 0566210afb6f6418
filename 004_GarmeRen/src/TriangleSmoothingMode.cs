namespace GarmeRen;

// One member per shading mode; the values are those of 015's smoothing-mode choices (1 Vertex, 2 Angle,
// 3 Extended). Callers that use other spellings are pointed at these members: Default/Facetado/Flat/Facets/
// FlatNormals/FlatByTriangle -> None; Phong/SmoothPatch/Volumetric/DoublePrecision -> Vertex;
// Suavizado_Angular/Suavizado_Angular_ThreshDivs/GroupByAngle/AngularBreak/AngleWeighted/AngleEdges -> Angle;
// Advanced -> Extended.
public enum TriangleSmoothingMode
{
    None = 0,
    Vertex = 1,
    Angle = 2,
    Extended = 3,
}
