/*
 * Filters a group's units in place and rebuilds the vertex list to hold only the vertices that the
 * kept units reference, renumbered.
 */
using System.Collections.Generic;
using System.Linq;
using GarmeRen;

namespace GalvaRo.Capas;

public static class CapaSubset
{
	public static void Retain(CapaGroup group, System.Func<CapaEntity, bool> keep)
	{// drop units rejected by keep and compact vertices to those still referenced
		Dictionary<int, int> map = new();
		List<CapaVertex> vertices = new();
		CapaEntity Copy(CapaEntity u) => new()
		{
			IdPP = u.IdPP,
			V0 = Map(u.V0),
			V1 = Map(u.V1),
			V2 = Map(u.V2),
			Active = u.Active,
			ColorArgb = u.ColorArgb,
			Values = u.Values,
			Area = u.Area,
			AverageThickness = u.AverageThickness,
			Density = u.Density
		};
		// New indices follow first use. If the first kept unit has V0 = 7, vertex 7 becomes index
		// 0.
		int Map(int old)
		{
			if (!map.TryGetValue(old, out int index))
			{
				index = vertices.Count;
				map.Add(old, index);
				vertices.Add(group.Vertices[old]);
			}
			return index;
		}
		// ToList runs every Copy, and so every Map read of the old group.Vertices, before either
		// list is replaced.
		List<CapaEntity> units = group.Units.Where(keep).Select(Copy).ToList();
		group.Units = units;
		group.Vertices = vertices;
	}
}
