using RMFreeCore.Data.Infrastructure;

namespace RMFreeCore.Data.Factory;

/// <summary>Persistent line header.</summary>
public sealed record DatabaseLineHeader(object Id, string Name, string User, int? Sector, int Color, int LineType, int Width, bool Closed, int FillMode, int FillColor);
