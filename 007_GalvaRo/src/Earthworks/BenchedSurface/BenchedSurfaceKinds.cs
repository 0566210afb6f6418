namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Whether benches climb or descend from the input polyline.</summary>
public enum VerticalDirection { Up, Down }

/// <summary>Order in which the input polyline is walked.</summary>
public enum TraversalDirection { Forward, Reverse, Cyclic }

/// <summary>How offset segments are joined: straight, curved, or both.</summary>
public enum SegmentIntersectionMode { Straight, Curved, Both }

/// <summary>Smoothing of the ore contour envelope.</summary>
public enum OreEnvelopeDetail { Balanced, Smooth }
