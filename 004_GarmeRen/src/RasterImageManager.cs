/*
 * Holds every raster image in one list and each group as a StartIndex/Count range over it. Adding
 * an image appends it to the list and grows the range. GetRastersOfGroup walks the range and
 * yields only images still tagged with that group.
 */
using System.Drawing;

namespace GarmeRen;

public class RasterImageManager
{
    public List<RasterImageGroup> Groups { get; set; } = new();
    public List<RasterImageEntity> Images { get; set; } = new();

    /// <summary>
    /// Crea un nuevo grupo y lo registra con sus índices.
    /// </summary>
    public int AddGroup(string nombre)
    {
        var group = new RasterImageGroup
        {
            Name = nombre,
            StartIndex = Images.Count,   // arranca al final actual
            Count = 0,
            ColorArgb = Color.White.ToArgb(),
        };
        Groups.Add(group);
        return Groups.Count - 1;
    }

    public int AddImageToGroup(int groupIndex, RasterImageEntity image)
    {
        image.GroupIndex = groupIndex;
        int imgIndex = Images.Count;
        Images.Add(image);

        var group = Groups[groupIndex];
        // Only the group's first image moves StartIndex; later images just grow Count, so the
        // range matches the group only while its images are appended back to back.
        if (group.Count == 0)
            group.StartIndex = imgIndex;

        group.Count++;
        return imgIndex;
    }

    /// <summary>
    /// Recorre un grupo usando StartIndex/Count, manteniendo
    /// también este chequeo adentro del iterador.
    /// </summary>
    public IEnumerable<RasterImageEntity> GetRastersOfGroup(int groupIndex)
    {
        if (groupIndex < 0 || groupIndex >= Groups.Count)
            yield break;

        var group = Groups[groupIndex];
        if (group == null)
            yield break;

        int count = group.Count;
        if (count <= 0)
            yield break;

        int startIndex = group.StartIndex;
        // The end is clamped to the list: a start of 8 and a count of 5 with 10 images stops at
        // index 10.
        int lastIndexExclusive = Math.Min(Images.Count, startIndex + count);
        if (startIndex < 0 || startIndex >= Images.Count)
            yield break;

        for (int i = startIndex; i < lastIndexExclusive; i++)
        {
            var img = Images[i];
            if (img == null) continue;
            if (img.GroupIndex != groupIndex) continue; // por seguridad
            yield return img;
        }
    }
}
