/*
 * Holds a zone's numeric Id and a Name that defaults to empty.
 */
namespace GarmeRen;

public sealed class SondeoZoneDefinition
{
    public int Id { get; set; }
    public string Name { get; set; } = "";
}
