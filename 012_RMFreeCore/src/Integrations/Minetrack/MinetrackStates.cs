namespace RMFreeCore.Integrations.Minetrack;

public enum MinetrackConnectionState { Disconnected, Connecting, Live, Error }

/// <summary>What a machine carries (Minetrack.Material).</summary>
public enum MinetrackMaterialState { Unknown, Ore, Waste }

/// <summary>Map symbol of a machine type (Minetrack.Symbol).</summary>
public enum MinetrackSymbol { Other, Truck, Loader, Bulldozer, Tanker, Worker }

/// <summary>Upload endpoint of a block report: raw (Production) or raw-cgdm.</summary>
public enum ZalrirelBlockReportTarget { Production, Cgdm }
