/*
 * Holds every setting of the benched-surface generator, checks them and derives the horizontal
 * offsets of a bench from them. It also declares the step record and the result container that the
 * generator fills. Validate runs ValidateGeometry first and then the cross-field rules, stopping
 * at the first failure. The offset properties call ValidateGeometry again, so reading them on bad
 * input throws. ForOreInterval builds a scaled copy through WithStartVertex for a shorter bench,
 * and members marked JsonIgnore stay out of JSON serialization.
 */
using System.Text.Json.Serialization;
using GarmeRen;

namespace GalvaRo.Earthworks.BenchedSurface;

/// <summary>Entrada pura del algoritmo de superficie por bancos.
/// El slope en grados es la pendiente media entre puente de banco (Z total = BenchHeight) y talud.</summary>
public sealed class BenchedSurfaceParameters
{
    /// <summary>Color relleno predeterminado.</summary>
    public const int DefaultTriangleColorArgb = unchecked((int)0xFFC8B080);

    public OreEnvelopeDetail OreDetail { get; set; } = OreEnvelopeDetail.Balanced;
    public bool IncludeOreBlocks { get; set; } = false;
    public bool IncludeOreIntermediateLevels { get; set; } = false;
    /// <summary>
    /// Starts empty. Validate rejects a blank value whenever IncludeOreBlocks is set.
    /// </summary>
    public string OreBlockSourceName { get; set; } = string.Empty;

    /// <summary>Candidato resuelto por el comando; no forma parte del perfil portable.</summary>
    [JsonIgnore]
    public int OreBlockSourceIndex { get; set; } = -1;

    [JsonIgnore] public OreBlockEnvelope? OreBlocks { get; set; }

    /// <summary>Rosetón opcional de pendiente por cuadrante respecto al azimut de avance.</summary>
    public SlopeRosette? Rosette { get; set; }

    /// <summary>Respeta pendiente y berma definidas por bloque cuando el campo las publica.</summary>
    public bool UseBlockSlopes { get; set; } = false;

    /// <summary>Interpreta la pendiente del bloque como cara incluyendo su berma.</summary>
    public bool BlockSlopeAnglesIncludeBerm { get; set; } = false;

    /// <summary>Permite un ángulo válido del bloque como respaldo inferior cuando Design_Slope falta.</summary>
    public bool BlockSlopeUseFallback { get; set; } = false;
    /// <summary>
    /// Required together with BlockSlopeFieldName when UseBlockSlopes is set. It must differ from
    /// OreBlockSourceName, ignoring case, when ore blocks are also on.
    /// </summary>
    public string BlockSlopeSourceName { get; set; } = string.Empty;

    /// <summary>Campo por bloque confirmado por el usuario o resuelto de forma única en CLI.</summary>
    public string BlockSlopeFieldName { get; set; } = string.Empty;

    [JsonIgnore] public IBenchedSurfaceDesignField? DesignField { get; set; }
    [JsonIgnore]
    public int BlockSlopeSourceIndex { get; set; } = -1;

    /// <summary>Pendiente media positiva en grados respecto a la horizontal.</summary>
    public double MeanSlopeDegrees { get; set; } = 45.0;
    /// <summary>
    /// With the default 45° mean slope, a height of 20 gives a total horizontal offset of 20, of
    /// which 7 is berm.
    /// </summary>
    public double BenchHeight { get; set; } = 20.0;
    public double BenchWidth { get; set; } = 7.0;
    public int BenchCount { get; set; } = 1;
    public int Quality { get; set; } = 70;
    public SegmentIntersectionMode SegmentIntersection { get; set; } = SegmentIntersectionMode.Curved;
    public int IntermediateLines { get; set; } = 0;
    public GenerationSide Side { get; set; } = GenerationSide.Right;
    public VerticalDirection VerticalDirection { get; set; } = VerticalDirection.Up;
    public TraversalDirection TraversalDirection { get; set; } = TraversalDirection.Cyclic;
    /// <summary>
    /// Validate only checks that this is not negative; no upper bound is checked here.
    /// </summary>
    public int StartVertexIndex { get; set; } = 0;
    public bool IncludeVertexConnections { get; set; } = false;
    [JsonIgnore] public int TriangleColorArgb { get; set; } = DefaultTriangleColorArgb;
    public bool GenerateT3 { get; set; } = true;
    public bool IncludeAccessRoad { get; set; } = false;
    public double AccessRoadWidth { get; set; } = 26.0;
    public double AccessRoadGradePercent { get; set; } = 12.0;
    public GenerationSide AccessRoadSide { get; set; } = GenerationSide.Right;
    public bool ImproveBenches { get; set; } = true;
    public bool CleanCloseVertices { get; set; } = true;
    public bool CleanInitialPolyline { get; set; } = true;
    /// <summary>
    /// Validate requires a finite value greater than zero, and the angle below must lie in [0, 90).
    /// </summary>
    public double VertexCleanupDistance { get; set; } = 1.0;
    public double VertexCleanupAngleDegrees { get; set; } = 1.0;

    /// <summary>Planificación interna del pie del talud: equilibra acceso mínimo contiguo e intersecciones.
    /// No forma parte del contrato CLI ni del perfil portable.</summary>
    [JsonIgnore] internal double? RoadPlanningElevation { get; set; }

    /// <summary>
    /// MemberwiseClone makes a shallow copy, so reference members such as Rosette, DesignField and
    /// OreBlocks stay shared with this instance until they are replaced.
    /// </summary>
    internal BenchedSurfaceParameters WithStartVertex(int index)
    {
        var copy = (BenchedSurfaceParameters)MemberwiseClone();
        copy.StartVertexIndex = index;
        return copy;
    }

    /// <summary>
    /// Scales the berm by f = height / BenchHeight so the mean slope stays the same. For example,
    /// height 10 against 20 gives f = 0.5 and a berm of 7 → 3.5, and at 45° the face offset goes
    /// from 13 to 6.5. The copy is a single forward bench that keeps its polyline as given.
    /// </summary>
    internal BenchedSurfaceParameters ForOreInterval(double height) {
        double f = height / BenchHeight;
        var p = WithStartVertex(0);
        p.IncludeOreBlocks = false; p.BenchCount = 1; p.BenchHeight = height;
        p.BenchWidth = BenchWidth * f; p.CleanInitialPolyline = false;
        p.TraversalDirection = TraversalDirection.Forward; p.GenerateT3 = true;
        // Rosette.Clone is used so the sector widths are multiplied on the new rosette rather than
        // through the shared reference.
        if (Rosette != null) { p.Rosette = Rosette.Clone();
            foreach (var s in p.Rosette.Sectors) s.BenchWidth *= f; }
        // A block-slope field rescales its own berm. Any other non-null field is wrapped
        // proportionally, and a null field stays null in the copy.
        if (DesignField is BlockSlopeDesignField b) p.DesignField = b.WithBermScale(f);
        else if (DesignField != null) p.DesignField = new ProportionalBenchDesign(DesignField, BenchHeight, f);
        return p;
    }
    /// <summary>
    /// Samples the wrapped field as if the bench still had the reference height, then multiplies
    /// the returned width by the fraction. All break queries pass straight through to the wrapped
    /// field.
    /// </summary>
    private sealed class ProportionalBenchDesign : IBenchedSurfaceDesignField {
        private readonly IBenchedSurfaceDesignField _source; private readonly double _reference, _fraction;
        public ProportionalBenchDesign(IBenchedSurfaceDesignField source, double referenceHeight, double fraction)
        { _source = source; _reference = referenceHeight; _fraction = fraction; }
        public BenchedSurfaceLocalDesign Sample(BenchedSurfaceDesignQuery q) {
            // With a reference height of 20, a source width of 7 and a fraction of 0.5, the sample
            // returns 3.5.
            var v = _source.Sample(q with { BenchHeight = _reference });
            return v with { BenchWidth = v.BenchWidth * _fraction }; }
        public IEnumerable<double> SegmentBreaks(GarmeRen.Point3D a, GarmeRen.Point3D b) => _source.SegmentBreaks(a, b);
        public IEnumerable<double> ElevationBreaks(double a, double b) => _source.ElevationBreaks(a, b);
        public IEnumerable<double> ElevationBreaks(IReadOnlyList<GarmeRen.Point3D> contour, double a, double b, double padding) => _source.ElevationBreaks(contour, a, b, padding);
    }

    /// <summary>
    /// Equals height / tan(slope). For example, 20 / tan 45° = 20.
    /// </summary>
    public double TotalHorizontalOffset { get { ValidateGeometry(); return BenchHeight / Math.Tan(MeanSlopeDegrees * Math.PI / 180.0); } }
    /// <summary>
    /// Face offset = total minus berm, so 20 − 7 = 13 with the defaults.
    /// </summary>
    public double FaceHorizontalOffset => TotalHorizontalOffset - BenchWidth;
    /// <summary>
    /// With the defaults this is atan2(20, 13) ≈ 57°. When block slopes are used without fallback,
    /// it returns a fixed 45° and skips the offset computation.
    /// </summary>
    public double FaceSlopeDegrees => UseBlockSlopes && !BlockSlopeUseFallback
        ? 45.0
        : Math.Atan2(BenchHeight, FaceHorizontalOffset) * 180.0 / Math.PI;

    /// <summary>
    /// Error messages are lookup keys such as "Ore.UpOnly", except for the geometry and road-grade
    /// messages, which are literal text.
    /// </summary>
    public void Validate()
    {
        if (!Enum.IsDefined(OreDetail)) throw new ArgumentOutOfRangeException(nameof(OreDetail));
        ValidateGeometry();
        if (IncludeOreBlocks && VerticalDirection != VerticalDirection.Up)
            throw new ArgumentException("Ore.UpOnly");
        if (IncludeOreBlocks && string.IsNullOrWhiteSpace(OreBlockSourceName))
            throw new ArgumentException("Ore.SelectSource");
        // Ore blocks and per-block slopes cannot read the same source. The comparison ignores
        // case.
        if (IncludeOreBlocks && UseBlockSlopes && OreBlockSourceName.Equals(
            BlockSlopeSourceName, StringComparison.OrdinalIgnoreCase))
            throw new ArgumentException("Ore.DifferentSource");
        // The rosette validates its sectors against the current bench height.
        Rosette?.Validate(BenchHeight);
        if (UseBlockSlopes && (string.IsNullOrWhiteSpace(BlockSlopeSourceName) ||
            string.IsNullOrWhiteSpace(BlockSlopeFieldName)))
            throw new ArgumentException("BlockSlope.SelectSource");
        if (!double.IsFinite(VertexCleanupDistance) || VertexCleanupDistance <= 0.0)
            throw new ArgumentOutOfRangeException(nameof(VertexCleanupDistance));
        if (!double.IsFinite(VertexCleanupAngleDegrees) ||
            VertexCleanupAngleDegrees < 0.0 || VertexCleanupAngleDegrees >= 90.0)
            throw new ArgumentOutOfRangeException(nameof(VertexCleanupAngleDegrees));
        if (BenchCount < 1) throw new ArgumentOutOfRangeException(nameof(BenchCount));
        if (IntermediateLines < 0) throw new ArgumentOutOfRangeException(nameof(IntermediateLines));
        if (Quality < 0 || Quality > 100) throw new ArgumentOutOfRangeException(nameof(Quality));
        if (!Enum.IsDefined(SegmentIntersection)) throw new ArgumentOutOfRangeException(nameof(SegmentIntersection));
        if (StartVertexIndex < 0) throw new ArgumentOutOfRangeException(nameof(StartVertexIndex));
        if (!Enum.IsDefined(Side)) throw new ArgumentOutOfRangeException(nameof(Side));
        if (!Enum.IsDefined(VerticalDirection)) throw new ArgumentOutOfRangeException(nameof(VerticalDirection));
        if (!Enum.IsDefined(TraversalDirection)) throw new ArgumentOutOfRangeException(nameof(TraversalDirection));
        if (IncludeAccessRoad)
        {
            if (!double.IsFinite(AccessRoadWidth) || AccessRoadWidth <= 0.0)
                throw new ArgumentOutOfRangeException(nameof(AccessRoadWidth));
            if (!double.IsFinite(AccessRoadGradePercent) || AccessRoadGradePercent <= 0.0)
                throw new ArgumentOutOfRangeException(nameof(AccessRoadGradePercent));
            if (!Enum.IsDefined(AccessRoadSide))
                throw new ArgumentOutOfRangeException(nameof(AccessRoadSide));
            // Takes the steepest-to-flattest minimum: each sector's face slope is computed with
            // the same formula as FaceSlopeDegrees, but using that sector's slope and berm.
            double minimumFaceSlope = Rosette == null ? FaceSlopeDegrees :
                Rosette.Sectors.Min(s => Math.Atan2(BenchHeight,
                    BenchHeight / Math.Tan(s.MeanSlopeDegrees * Math.PI / 180.0) - s.BenchWidth) *
                    180.0 / Math.PI);
            // Compares the grade as a tangent. For example, 12% → 0.12 against tan 57° ≈ 1.54
            // passes. The check runs only when neither a design field nor block slopes can change
            // the face.
            if (DesignField == null && !UseBlockSlopes &&
                AccessRoadGradePercent / 100.0 >= Math.Tan(minimumFaceSlope * Math.PI / 180.0))
                throw new ArgumentException("La pendiente de pista debe ser menor que la pendiente de cara.");
        }
    }

    /// <summary>
    /// Checks height, mean slope and berm, then checks that room remains for the face.
    /// </summary>
    private void ValidateGeometry()
    {
        if (!double.IsFinite(BenchHeight) || BenchHeight <= 0.0)
            throw new ArgumentOutOfRangeException(nameof(BenchHeight), "La altura del banco debe ser positiva y finita.");
        if (!double.IsFinite(MeanSlopeDegrees) || MeanSlopeDegrees <= 0.0 || MeanSlopeDegrees >= 90.0)
            throw new ArgumentOutOfRangeException(nameof(MeanSlopeDegrees), "La pendiente media debe estar entre 0 y 90 grados.");
        if (!double.IsFinite(BenchWidth) || BenchWidth < 0.0)
            throw new ArgumentOutOfRangeException(nameof(BenchWidth), "El ancho de berma debe ser no negativo y finito.");
        double total = BenchHeight / Math.Tan(MeanSlopeDegrees * Math.PI / 180.0);
        // The face-room check applies only when the mean slope will be used to build the face,
        // meaning block slopes are off or fallback is allowed.
        bool reconstructionWillValidate = !UseBlockSlopes || BlockSlopeUseFallback;
        // Uses a tolerance relative to the larger of total and berm. At height 20 and 45°, a berm
        // of 20 fails and a berm of 19.9 passes.
        if (!double.IsFinite(total) || total <= 0.0 ||
            (reconstructionWillValidate && total - BenchWidth <= Math.Max(total, BenchWidth) * 1e-12))
            throw new ArgumentException("La pendiente media, la altura y el ancho de berma no dejan espacio para el talud.");
    }
}

/// <summary>
/// Labels the stages recorded in a result's Steps list.
/// </summary>
public enum BenchedSurfaceStepType
{
    Input,
    CleanVertices,
    ImproveCorners,
    GenerateBench,
    FinalPolyline,
    Slope,
    ContourAdjustment
}

/// <summary>
/// One recorded stage: its kind, a numeric value, and the polylines before and after the stage.
/// </summary>
public sealed class BenchedSurfaceStep
{
    public BenchedSurfaceStepType Type { get; set; }
    public double Value { get; set; }
    public OrderedPolyline3D InputPolyline { get; set; }
    public OrderedPolyline3D OutputPolyline { get; set; }
}

/// <summary>
/// Every collection starts empty and is filled by the generator. The colour defaults to the
/// parameters' fill colour.
/// </summary>
public sealed class BenchedSurfaceResult
{
    public OrderedPolyline3D InitialPolyline { get; set; } = new();
    public OrderedPolyline3D SlopeEndPolyline { get; set; } = new();
    public OrderedPolyline3D FinalPolyline { get; set; } = new();
    public List<OrderedPolyline3D> GeneratedContours { get; } = new();
    public List<GarmeRen.SurfaceSegment> SurfaceSegments { get; } = new();
    public List<GarmeRen.Point3D> TriangleVertices { get; } = new();
    public List<GarmeRen.Triangle> Triangles { get; } = new();
    public int TriangleColorArgb { get; set; } = BenchedSurfaceParameters.DefaultTriangleColorArgb;
    public List<BenchedSurfaceStep> Steps { get; } = new();
    public List<OrderedPolyline3D> AccessRoadCenterlines { get; } = new();
}
