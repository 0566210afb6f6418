namespace GalvaRo.Surfaces;

public static partial class SurfaceBoundary
{
	private sealed partial class PlanPoint
	{
		public PlanPoint(double x, double y)
		{
			X = x;
			Y = y;
		}
	}
}
