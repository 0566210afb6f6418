using System;

namespace GarmeRen
{
    /// <summary>
    /// Índice de proyecciones de puntos 3D
    /// </summary>
    public sealed class ProjectedPointIndex
    {
        private readonly int[] _offsets;
        private readonly int[] _ids;
        private readonly int _side;
        private readonly double _minU, _minV, _maxU, _maxV, _scaleU, _scaleV;

        /// <summary>
        /// constructor de la clase, requiere del número de puntos, la referencia a la función que devuelve el punto a partir del número
        /// y si la proyección es en las coordenadas (0,1) es en el frente, (0, 2) es en perfil y en otro caso en planta
        /// </summary>
        /// <param name="count">número de puntos</param>
        /// <param name="point">función para obtener el punto dado un indice</param>
        /// <param name="projection">tipo de proyección</param>
        public ProjectedPointIndex(int count, Func<int, Point3D> point, int projection)
        {
            // Aims at about 24 points per cell. Example: 2400 points give sqrt(100), a 10×10 grid;
            // the side is capped at 512.
            _side = Math.Clamp((int)Math.Sqrt(Math.Max(1, count / 24)), 1, 512);
            _minU = _minV = double.PositiveInfinity; _maxU = _maxV = double.NegativeInfinity;
            for (int i = 0; i < count; i++)
            {
                Point3D p = point(i);
                double u = U(p, projection), v = V(p, projection);
                if (!double.IsFinite(u) || !double.IsFinite(v)) continue;
                _minU = Math.Min(_minU, u); _maxU = Math.Max(_maxU, u); _minV = Math.Min(_minV, v); _maxV = Math.Max(_maxV, v);
            }
            // If the extent is zero, the scale is 0 and every point falls in column or row 0.
            _scaleU = _maxU > _minU ? _side / (_maxU - _minU) : 0;
            _scaleV = _maxV > _minV ? _side / (_maxV - _minV) : 0;
            // Compressed layout: the ids of cell k lie in _ids from _offsets[k] to _offsets[k+1].
            _offsets = new int[_side * _side + 1];
            for (int i = 0; i < count; i++)
            {
                Point3D p = point(i);
                double u = U(p, projection), v = V(p, projection);
                // Counts into k+1 so that the prefix sum that follows leaves the start of each
                // cell in _offsets[k].
                if (double.IsFinite(u) && double.IsFinite(v)) _offsets[Cell(u, v) + 1]++;
            }
            for (int i = 1; i < _offsets.Length; i++) _offsets[i] += _offsets[i - 1];
            _ids = new int[_offsets[^1]];
            // Works on a copy so that _offsets still holds each cell's start after the fill.
            int[] cursor = (int[])_offsets.Clone();
            for (int i = 0; i < count; i++)
            {
                Point3D p = point(i);
                double u = U(p, projection), v = V(p, projection);
                if (double.IsFinite(u) && double.IsFinite(v)) _ids[cursor[Cell(u, v)]++] = i;
            }
        }
        /// <summary>
        /// Obtiene la coordenada U segun proyección
        /// </summary>
        /// <param name="p">punto 3d</param>
        /// <param name="projection">proyección deseada</param>
        /// <returns></returns>
        private static double U(Point3D p, int projection) => projection == 2 ? p.Y : p.X;

        /// <summary>
        /// Obtiene la coordenada V según la proyección
        /// </summary>
        /// <param name="p">punto 3d</param>
        /// <param name="projection">proyección deseada</param>
        /// <returns></returns>
        private static double V(Point3D p, int projection) => projection == 0 ? p.Y : p.Z;

        /// <summary>
        /// Obtiene el indice de columna de una coordenada U
        /// </summary>
        /// <param name="u">valor en coordenada u</param>
        /// <returns></returns>
        private int Column(double u) => _scaleU == 0 ? 0 : (int)Math.Clamp((u - _minU) * _scaleU, 0, _side - 1);
        
        private int Row(double v) => _scaleV == 0 ? 0 : (int)Math.Clamp((v - _minV) * _scaleV, 0, _side - 1);
        private int Cell(double u, double v) => Row(v) * _side + Column(u);

        /// <summary>
        /// Recorre los puntos candidatos de las celdas que cubren el entorno de (u, v)
        /// </summary>
        /// <param name="u">valor en coordenada u</param>
        /// <param name="v">valor en coordenada v</param>
        /// <param name="radius">radio</param>
        /// <param name="candidate">delegado que recibe id a evaluar</param>
        public void Query(double u, double v, double radius, Action<int> candidate)
        {
            // Returns nothing for invalid input or when the search square misses the bounding box.
            // The cells give a square, so candidates may lie outside the radius and the caller
            // must test the distance.
            if (!double.IsFinite(u) || !double.IsFinite(v) || !double.IsFinite(radius) || radius < 0 || u + radius < _minU || u - radius > _maxU || v + radius < _minV || v - radius > _maxV) return;
            // Column and row are clamped, so the range never leaves the grid.
            int c0 = Column(u - radius), c1 = Column(u + radius), r0 = Row(v - radius), r1 = Row(v + radius);
            for (int r = r0; r <= r1; r++)
                for (int c = c0; c <= c1; c++)
                {
                    int cell = r * _side + c;
                    for (int i = _offsets[cell]; i < _offsets[cell + 1]; i++) candidate(_ids[i]);
                }
        }
    }
}
