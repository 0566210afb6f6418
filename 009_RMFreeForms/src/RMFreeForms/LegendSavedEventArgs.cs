/*
 * Event data holding the OriginalName string, the saved LegendDefinition and a
 * WasEffectiveDefinition flag that defaults to true.
 */
using RMFreeCore.IO.Xml;
namespace RMFreeForms;
public sealed class LegendSavedEventArgs:EventArgs{public LegendSavedEventArgs(string originalName,LegendDefinition definition,bool effective=true){OriginalName=originalName;Definition=definition;WasEffectiveDefinition=effective;}public string OriginalName{get;}public LegendDefinition Definition{get;}public bool WasEffectiveDefinition{get;}}
