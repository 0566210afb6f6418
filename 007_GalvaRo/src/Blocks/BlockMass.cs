/*
 * Computes a block's weight as the product of its sides times density, and builds a weight field
 * definition that records that density. Density must be finite and positive first.
 */
using System;
using System.Text.Json;
using GarmeRen;

namespace GalvaRo.Blocks;

public static class BlockMass
{
    public static void ValidateDensity(double density)
    {
        if (!double.IsFinite(density) || density <= 0) throw new ArgumentException("InvalidDensity");
    }
    public static double Weight(float sizeX, float sizeY, float sizeZ, double density)
    {
        ValidateDensity(density);
        // Multiplying in double keeps float sides from overflowing early; sides 2, 3, 4 with
        // density 2.5 give 60.
        double value = (double)sizeX * sizeY * sizeZ * density;
        if(sizeX <= 0 || sizeY <= 0 || sizeZ <= 0 || !double.IsFinite(value) || value <= 0) throw new ArgumentException("InvalidDensity");
        return value;
    }
    public static BlockFieldDef WeightField(int index, double density)
    {
        ValidateDensity(density);
        return new()
        {
            Index = index,
            Name = "Peso",
            DataType = BlockFieldType.Double,
            IsPeso = true,
            Unit = "t",
            CalculationMethod = "GeometricVolumeTimesDensity",
            CalculationRegion = JsonSerializer.Serialize(new { density })
        };
    }
}
