namespace GarmeRen;

// One member per kind of project entity. The values are those of 015 EntityTransformDialog, whose labels are
// indexed by them (Lines, Surfaces, Points, Triangles, Blocks, Drillholes, Rasters, Notes, Layers); 013
// ProjectDocumentFiles casts 4..8 for the kinds the .tot scene drops, and EntityTransformParameters' default mask
// 511 covers 0 to 8. Callers that use other spellings are pointed at these members:
// Line/Lines/Lineas/iLinea/PoliLinea/Polilinea/PolyLine/Polylines/Poligono -> Linea;
// Surface/Surfaces/Superficies/iSuperficie/Superficie_Rapida/TramoDeSuperficie/Arista/Frontera -> Superficie;
// Point/Points/Puntos/iPunto/TPuntos/TipoPunto/PointGroup/PuntoVacioCategoria/PC -> Punto;
// Triangle/Triangles/Triangulos/Triangulacion/Triangulation/TriangleGroup/Mesh/Mesh3d/TriangleMesh/Triangulo3D/
// SuperficieTriangulada/SuperficieTIN/CaraPoly3D/T3/Volumen/Solid/Ellipsoid(s) -> Triangulo;
// Note/Notes/Notas/Texto/Textos/Etiquetas -> Nota; Block/Blocks/Bloques/BlockGroup/BlockModels/MALLA_BLOQUES/
// EBloqueModelo/EconomicBlock -> Bloque; Capas/Layers/Layer3D/GrupoCapas/Units -> Capa; Sondeos/Hole/Holes/
// Drillhole(s)/Collar/Perforacion/Litologia/Zone/Composite -> Sondeo; Raster/Rasters/RasterImage/ImagenRaster -> Imagen.
// Where a spelling named another kind at one place (Poligono, Arista, Frontera, Perforacion, Composite, Solid,
// Triangulacion), that place takes the member its code works on.
public enum TipoEntidad
{
    Linea = 0,
    Superficie = 1,
    Punto = 2,
    Triangulo = 3,
    Bloque = 4,
    Sondeo = 5,
    Imagen = 6,
    Nota = 7,
    Capa = 8,
}
