/*
 * Carries one legend entry: its text, its layout rectangle and an optional colour value.
 */
namespace QuavaRex.Pdf3D;

internal sealed record LegendText(System.Drawing.RectangleF Bounds, string Text, int? Color);
