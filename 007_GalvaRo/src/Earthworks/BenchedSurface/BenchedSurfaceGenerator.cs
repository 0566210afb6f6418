/*
 * Validates a benched-surface request, chooses a generator and returns its result. Generate checks
 * the sources, runs the ore generator or GenerateCore, samples a block-slope field at every
 * produced point, and turns geometry errors and ArgumentExceptions tied to input into diagnostics
 * located on the input. GenerateCore optionally cleans close vertices and orients the polyline at
 * the start vertex. It then hands off to the access-road, design-field, rosette or
 * variable-elevation generator in that order, offsetting only level inputs without those features
 * itself. AddContour, IdentityCorners and AddConnections are shared with the other generators for
 * contour segments and corner mapping.
 */
#pragma warning disable 1591
namespace GalvaRo.Earthworks.BenchedSurface
{
    //BenchedSurfaceGenerator is the public entry point: cancellable
    //offsetting, located geometry diagnostics, construction-orientation
    //rotation, and a complete benched surface containing its banks, benches
    //and final contour.
    using GalvaRo.Earthworks;
    using GarmeRen;
    using System; using System.Collections.Generic; using System.Linq; using System.Threading;

    /// <summary>
    /// Public entry point for generating earth-bench surfaces.
    /// </summary>
    public static class BenchedSurfaceGenerator
    {
        /// <summary>
        /// Errors with ParamName "input" come back as located diagnostics; other exceptions,
        /// cancellation included, pass through unchanged.
        /// </summary>
        public static BenchedSurfaceResult Generate(
            OrderedPolyline3D input,
            BenchedSurfaceParameters parameters,
            CancellationToken cancellationToken = default)
        {
            ArgumentNullException.ThrowIfNull(input);
            ArgumentNullException.ThrowIfNull(parameters);
            parameters.Validate();
            if (parameters.UseBlockSlopes && parameters.DesignField is null) throw new ArgumentException("BlockSlope.SelectSource");
            if (parameters.IncludeOreBlocks && parameters.OreBlocks is null) throw new ArgumentException("Ore.SelectSource");
            try
            {
                var result = parameters.IncludeOreBlocks
                    ? OreBenchedSurfaceGenerator.Generate(input, parameters, cancellationToken)
                    : GenerateCore(input, parameters, cancellationToken);
                if (parameters.DesignField is BlockSlopeDesignField blocks)
                {
                    // Each step output vertex, triangle vertex and segment endpoint is sampled as
                    // a degenerate query whose five points coincide, with cancellation checked per
                    // point.
                    foreach (var point in result.Steps.SelectMany(s => s.OutputPolyline.Vertices).Concat(result.TriangleVertices)
                        .Concat(result.SurfaceSegments.SelectMany(s => new[] { s.StartPoint, s.EndPoint })))
                    {
                        cancellationToken.ThrowIfCancellationRequested();
                        blocks.Sample(new BenchedSurfaceDesignQuery(point, point, point, point, point, parameters.BenchHeight));
                    }
                }
                return result;
            }
            catch (BenchedSurfaceGeometryException geometry)
            {
                // The diagnostic is located against the caller's input, and the bare throw keeps
                // the stack trace.
                geometry.Diagnostic.LocateSource(input);
                throw;
            }
            catch (ArgumentException ex) when (ex.ParamName == nameof(input))
            {
                // Only exceptions naming the input parameter are wrapped; the access-road
                // generator throws with nameof(input), which matches this filter.
                var located = BenchedSurfaceDiagnostic.Region(ex.Message, input, ex);
                located.Diagnostic.LocateSource(input);
                throw located;
            }
        }

        static BenchedSurfaceResult GenerateCore(
            OrderedPolyline3D input,
            BenchedSurfaceParameters parameters,
            CancellationToken cancellationToken)
        {
            ArgumentNullException.ThrowIfNull(input);
            ArgumentNullException.ThrowIfNull(parameters);
            parameters.Validate();
            if (!input.CanStartAt(parameters.StartVertexIndex))
                throw new ArgumentOutOfRangeException(nameof(parameters.StartVertexIndex));

            // Skipped when an access-road section is present so its vertices stay put. The start
            // vertex is protected from removal, and its index is looked up again because removals
            // before it shift positions.
            if (parameters.CleanCloseVertices && parameters.CleanInitialPolyline && input.AccessRoadSection is null)
            {
                var start = input.Vertices[parameters.StartVertexIndex];
                input = PolylineVertexCleaner.Clean(input, parameters.VertexCleanupDistance,
                    parameters.VertexCleanupAngleDegrees, new HashSet<Point3D> { start },
                    cancellationToken, null, 0d);
                parameters = parameters.WithStartVertex(input.Vertices.ToList().IndexOf(start));
            }

            // An empty input counts as level; any elevation spread above 1e-6 makes it variable.
            bool variable = input.Count > 0
                && input.Vertices.Max(p => p.Z) - input.Vertices.Min(p => p.Z) > 1e-6;

            PolylineOffsetEngine.Validate(input, 1e-6,
                cancellationToken, allowVariableElevation: variable);

            // Rechecked because cleaning may have removed vertices.
            if (parameters.StartVertexIndex >= input.Count)
                throw new ArgumentOutOfRangeException(nameof(parameters.StartVertexIndex));
            // A closed polyline is rotated to begin at the start vertex; an open one starting at
            // its last vertex is reversed so traversal begins there.
            var current = input.IsClosed
                ? input.RotateToVertex(parameters.StartVertexIndex)
                : (parameters.StartVertexIndex == input.Count - 1 ? input.Reversed() : input.Clone());
            if (parameters.TraversalDirection == TraversalDirection.Reverse)
                current = current.Reversed();
            // Order decides precedence: access road over design field over rosette over variable
            // elevation. The access-road path also receives the start point itself, taken from the
            // possibly cleaned input.
            if (parameters.IncludeAccessRoad)
                return AccessRoadSurfaceGenerator.Generate(current, input.Vertices[parameters.StartVertexIndex], parameters, cancellationToken);
            if (parameters.DesignField is not null)
                return VariableElevationSurfaceGenerator.Generate(current, parameters, cancellationToken);
            if (parameters.Rosette is not null)
                return RosetteSurfaceGenerator.Generate(current, parameters, cancellationToken);
            if (variable)
                return VariableElevationSurfaceGenerator.Generate(current, parameters, cancellationToken);

            var result = new BenchedSurfaceResult
            {
                InitialPolyline = current.Clone(),
                TriangleColorArgb = parameters.TriangleColorArgb
            };
            var mesh = new BenchedSurfaceMeshBuilder(result);
            AddContour(result, current);
            double elevationSign = parameters.VerticalDirection == VerticalDirection.Up ? 1 : -1;
            int intermediateSteps = checked(parameters.IntermediateLines + 1);
            // Straight intersection mode offsets with no quality value.
            int? generatorQuality = parameters.SegmentIntersection == SegmentIntersectionMode.Straight
                ? null : parameters.Quality;

            for (int bench = 0; bench < parameters.BenchCount; bench++)
            {
                cancellationToken.ThrowIfCancellationRequested();
                // Every line is offset from faceSource by a fraction of the face offset rather
                // than from the previous line, so successive corner tables index the same source
                // corners and can be paired in strips. Example: height 10 and one intermediate
                // line give fractions 0.5 and 1, hence elevations +5 and +10.
                var faceSource = current;
                var faceOriginalCorners = IdentityCorners(faceSource.Count);
                for (int line = 1; line <= intermediateSteps; line++)
                {
                    double fraction = (double)line / intermediateSteps;
                    var offsetResult = PolylineOffsetEngine.OffsetWithCorners(
                        faceSource,
                        parameters.FaceHorizontalOffset * fraction,
                        parameters.Side,
                        elevationSign * parameters.BenchHeight * fraction + faceSource.Vertices[0].Z,
                        quality: generatorQuality,
                        cancellationToken: cancellationToken);
                    var next = offsetResult.Polyline;

                    result.Steps.Add(new BenchedSurfaceStep
                    {
                        Type = BenchedSurfaceStepType.Slope,
                        Value = parameters.BenchHeight / intermediateSteps,
                        InputPolyline = current,
                        OutputPolyline = next
                    });

                    if (parameters.IncludeVertexConnections)
                        AddConnections(result, current, next, faceOriginalCorners, offsetResult.Corners);

                    mesh.AddStrip(current, next, faceOriginalCorners, offsetResult.Corners,
                        cancellationToken, parameters.FaceSlopeDegrees, false);
                    AddContour(result, next);
                    current = next;
                    faceOriginalCorners = offsetResult.Corners;
                }
                result.SlopeEndPolyline = current;

                if (parameters.BenchWidth > 0)
                {
                    // Both mode re-offsets faceSource by the total horizontal offset, reusing the
                    // last line's corner table; otherwise the crest is offset by BenchWidth with
                    // identity corners. Either way the bench stays at crest elevation.
                    bool reset = parameters.SegmentIntersection == SegmentIntersectionMode.Both;
                    var benchyInput = reset ? faceSource : current;
                    var originalCorners = reset
                        ? faceOriginalCorners : IdentityCorners(current.Count);
                    var offsetResult = PolylineOffsetEngine.OffsetWithCorners(
                        benchyInput,
                        reset ? parameters.TotalHorizontalOffset : parameters.BenchWidth,
                        parameters.Side,
                        current.Vertices[0].Z,
                        quality: reset ? null : generatorQuality,
                        cancellationToken: cancellationToken);
                    var next = offsetResult.Polyline;

                    result.Steps.Add(new BenchedSurfaceStep
                    {
                        Type = BenchedSurfaceStepType.GenerateBench,
                        Value = parameters.BenchWidth,
                        InputPolyline = current,
                        OutputPolyline = next
                    });

                    if (parameters.IncludeVertexConnections)
                        AddConnections(result, current, next, originalCorners, offsetResult.Corners);

                    mesh.AddStrip(current, next, originalCorners, offsetResult.Corners,
                        cancellationToken, 0, false);
                    AddContour(result, next);
                    current = next;
                }
            }

            // The boundary is cleaned once, after all benches; with BenchCount 0 only the initial
            // contour exists.
            current = mesh.CleanBoundary(current, parameters, cancellationToken);
            result.FinalPolyline = current.Clone();

            if (!parameters.GenerateT3)
            {
                result.Triangles.Clear();
                result.TriangleVertices.Clear();
            }

            return result;
        }

        internal static void AddContour(BenchedSurfaceResult result, OrderedPolyline3D line)
        {
            // Id is the contour's index in GeneratedContours, tying its edges to it; the modulo
            // supplies the closing edge.
            int groupIndex = result.GeneratedContours.Count;
            result.GeneratedContours.Add(line);
            for (int i = 0; i < line.EdgeCount; i++)
                result.SurfaceSegments.Add(new SurfaceSegment
                {
                    StartPoint = line.Vertices[i],
                    EndPoint = line.Vertices[(i + 1) % line.Count],
                    GroupIndex = -1,
                    Id = groupIndex
                });
        }

        /// <summary>
        /// Maps each vertex to itself with one replica, the corner table of a polyline not yet
        /// offset.
        /// </summary>
        internal static (int original, int replicas)[] IdentityCorners(int count)
        {
            return Enumerable.Range(0, count).Select(i => (i, 1)).ToArray();
        }

        /// <summary>
        /// Both tables must have equal length, entry i describing the same source corner. Each
        /// corner gets max(inputCount, outputCount) segments spread over both replica runs: one
        /// input and three output replicas give fractions 0, 0.5 and 1, a fan from one input vertex
        /// to output start, start+1 and start+2.
        /// </summary>
        internal static void AddConnections(BenchedSurfaceResult result, OrderedPolyline3D input,
            OrderedPolyline3D output, (int original, int replicas)[] inputCorners,
            (int original, int replicas)[] outputCorners)
        {
            for (int corner = 0; corner < inputCorners.Length; corner++)
            {
                var (inputStart, inputCount) = inputCorners[corner];
                var (outputStart, outputCount) = outputCorners[corner];
                var connections = Math.Max(inputCount, outputCount);
                for (int i = 0; i < connections; i++)
                {
                    var fraction = connections == 1 ? 0 : (double)i / (connections - 1);
                    result.SurfaceSegments.Add(new SurfaceSegment
                    {
                        StartPoint = input.Vertices[inputStart + (int)Math.Round(fraction * (inputCount - 1))],
                        EndPoint = output.Vertices[outputStart + (int)Math.Round(fraction * (outputCount - 1))],
                        GroupIndex = -1,
                        Id = -1
                    });
                }
            }
        }
    }
}
