namespace GalvaRo.Blocks;

/// <summary>Quadrant condition a block must meet to take a category.</summary>
public enum BlockCategoryCondition { Any, TwoHoleQuadrants, ThreeHoleQuadrants, FourHoleQuadrants, TwoSampleQuadrants, ThreeSampleQuadrants }

/// <summary>Numeric comparison of a block field filter.</summary>
public enum BlockFieldComparison { Equal, NotEqual, Less, LessOrEqual, Greater, GreaterOrEqual }

/// <summary>Text comparison of a block field filter.</summary>
public enum BlockTextComparison { Equal, NotEqual, Contains, NotContains, StartsWith, EndsWith }

/// <summary>Blocks counted by a summary: all, or only the active ones.</summary>
public enum BlockActivityScope { All, Active }

/// <summary>What the position columns of a block table hold: centroid coordinates or block indices.</summary>
public enum BlockImportPosition { Centroid, Indices }

/// <summary>Faces kept in a block envelope (the dialog lists them in this order).</summary>
public enum BlockEnvelopeFaces { All, Top, Bottom, ExceptTop, OpenPit }

/// <summary>Domain filter of assay compositing (the dialog lists them in this order).</summary>
public enum CompositeFilter { All, SubSample, Zones }

/// <summary>What happens to a short last composite (the dialog lists them in this order).</summary>
public enum CompositeTail { Keep, Discard, CompleteFirst, CompleteLast }

/// <summary>How a lithology block takes its category.</summary>
public enum LithologyModelMethod { WeightedVote, NearestSample }

/// <summary>Test of a block against the upper limit surface (the dialog lists them in this order).</summary>
public enum LithologyUpperLimitMode { CenterHeight, EntireBlock }

/// <summary>Sampling of the implicit field: 0 manual spacing, 1 adaptive (the dialog's order).</summary>
public enum ImplicitSamplingMode { Fixed, Adaptive, Legacy }

/// <summary>Subdivision of the implicit iso-surface cells; the value is the subdivision level (the dialog's order).</summary>
public enum ImplicitDetailLevel { Draft, Normal, Fine }
