namespace GarmeRen
{
    /// <summary>
    /// Clase que implementa el concepto vertice de una CAPA con un ID punto medio y normal
    /// </summary>
    public readonly record struct CapaVertex(string Id, Point3D Center, Point3D Normal, double Thickness)
    {
        /// <summary>
        /// Vertice superior con mitad de espesor
        /// </summary>
        public Point3D Upper => Offset(0.5);

        /// <summary>
        /// vertice inferior con mitad de espesor
        /// </summary>
        public Point3D Lower => Offset(-0.5);

        /// <summary>
        /// The offset scales the normal by the thickness, so the normal is taken as unit length;
        /// Upper and Lower then sit half a thickness either side of the center.
        /// </summary>
        private Point3D Offset(double side) => new(
            Center.X + (side * Thickness * Normal.X),
            Center.Y + (side * Thickness * Normal.Y),
            Center.Z + (side * Thickness * Normal.Z));
    }
}
