namespace RMFreeCore.Data.Factory;

/// <summary>Kind of a drill-hole table set: samples (assays) or lithology.</summary>
public enum SondeoTableSetKind { Samples, Lithology }

/// <summary>Drill-hole catalogue tables (SondeoCatalogService.Definition).</summary>
public enum SondeoCatalogKind { Sectors, Groups, Zones, Lithologies, Elements }

/// <summary>Sort axes of a grade-control read: its first two letters (East, North, Z).</summary>
public enum GradeControlOrder { EN, EZ, NE, NZ, ZE, ZN }
