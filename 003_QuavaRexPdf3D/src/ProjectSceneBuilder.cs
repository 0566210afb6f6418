/*
 * Converts a ProyectoGeom into an ExportScene of meshes, lines, points and textured quads for 3D
 * export, writing any generated PNG files into the given directory. It walks each entity
 * collection group by group and skips hidden or deleted groups. Local functions share state with
 * the main body: `entity`, which BeginGroup sets, tags every part created after it; `cache` merges
 * parts that share entity, name, primitive and colour; `images` ensures each texture file is
 * copied only once. Text labels are rasterised into camera-facing quads sized from a
 * world-units-per-pixel value, which is derived from the bounding box of all geometry, so text is
 * added last. Parts that end up with no indices are removed, and the scene is normalized before it
 * is returned.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using MelviLor;
using MelviLor.ModeloGeometria;
using GarmeRen;
using LineFillStyle = GarmeRen.LineFillStyle;
namespace QuavaRex.Pdf3D;

public static class ProjectSceneBuilder
{
  public static ExportScene Build(ProyectoGeom project, string directory,
    CancellationToken cancellation = default)
  {
    // A null project name falls back to "QuavaRex" as the scene title.
    var scene=new ExportScene{Title=project.Nombre??"QuavaRex"};
    // Maps (full source path, opacity) to the padded PNG copy made by CopyTexture, so a repeated
    // texture is written only once.
    var images=new Dictionary<(string,double),string>();
    // Lookup used by Part: the same entity, name, primitive and ARGB value always returns the same
    // ScenePart.
    var cache=new Dictionary<(SceneEntity?,string,Primitive,int),ScenePart>();
    // Holds the current group's SceneEntity and stays null until the first BeginGroup; Part,
    // AddText and the raster parts all read it.
    SceneEntity? entity=null;
    // Borehole labels are collected here and drawn later, because their pixel-to-world scale is
    // only known once all geometry is in the scene.
    var boreholeLabels=new List<(SceneEntity? Entity,string Name,string Text,Point3D Position)>();
    for(var gi=0;gi<project.Lineas.Groups.Count;gi++)
    {
      var g=project.Lineas.Groups[gi];
      if(!Visible(g)) continue;
      BeginGroup(TipoEntidad.Linea,gi,g.Name);
      foreach(var segment in project.Lineas.GetSegmentsOfGroup(gi))
      {
        cancellation.ThrowIfCancellationRequested();
        // Every segment of a group has the same name and colour, so all of them append to one
        // merged Lines part.
        Line($"LIN {gi+1} {g.Name}",segment.StartPoint,segment.EndPoint,PartColor(g.ColorArgb));
      }
      // A fill is produced only for a closed group with a fill mode other than None, and only when
      // closed segments can be built.
      if(g.Closed&&g.FillMode!=(int)LineFillStyle.None
        &&project.Lineas.TryBuildSegmentsForClosedState(gi,true,out var closedSegments,out _))
      {
        // Each closed segment supplies its start point, so the ring has one vertex per segment.
        var faceRing=closedSegments.Select(s=>s.StartPoint).ToList();
        List<int>? faceTriangles=null;
        // If triangulation fails, the group is drawn with its outline only.
        if(PolygonTriangulator3D.TryTriangulate(faceRing,out faceTriangles))
        {
          // The percentage becomes a factor that scales the colour's alpha, e.g. 50 gives 0.5.
          var fillPart=Part($"LIN {gi+1} {g.Name} / fill",Primitive.Mesh,PartColor(g.FillColorArgb,g.FillOpacityPercent/100d));
          fillPart.Positions.AddRange(faceRing);
          fillPart.Indices.AddRange(faceTriangles);
          // A solid fill uses only the part colour; every other mode also gets a texture and UVs.
          if(g.FillMode!=(int)LineFillStyle.Solid)
          {
            string texture;
            // A raster fill with a bitmap name reuses the cached full-opacity copy; otherwise a
            // hatch tile is generated.
            if(g.FillMode==(int)LineFillStyle.Raster&&!string.IsNullOrEmpty(g.BitmapName))
              texture=CachedTexture(g.BitmapName,1);
            else
            {
              // The tile is named by group index, so each filled group writes its own file.
              texture=Path.Combine(directory,$"fill-{gi}.png");
              var patternStyle=(LineFillStyle)g.FillMode switch
              {
                LineFillStyle.Vertical=>HatchStyle.Vertical,
                LineFillStyle.DiagonalUp=>HatchStyle.BackwardDiagonal,
                LineFillStyle.DiagonalDown=>HatchStyle.ForwardDiagonal,
                LineFillStyle.Cross=>HatchStyle.Cross,
                LineFillStyle.DiagonalCross=>HatchStyle.DiagonalCross,
                _=>HatchStyle.Horizontal,
              };
              // Hatch lines use the fill colour at full alpha on a transparent background; any
              // translucency comes from the part colour instead.
              using(var bitmap=new Bitmap(512,512)){using(var graphics=Graphics.FromImage(bitmap)){graphics.Clear(Color.Transparent);using(var brush=new HatchBrush(patternStyle,Color.FromArgb(255,Color.FromArgb(g.FillColorArgb)),Color.Transparent))graphics.FillRectangle(brush,0,0,512,512);}bitmap.Save(texture,ImageFormat.Png);}
            }
            fillPart.Texture=texture;
            // Newell's method sums these terms into the polygon normal, e.g. a ring lying in the
            // XY plane leaves nx = ny = 0 and only nz nonzero.
            double nx=0,ny=0,nz=0;
            for(int vi=0;vi<faceRing.Count;vi++)
            {
              var a=faceRing[vi];
              var b=faceRing[(vi+1)%faceRing.Count];
              nx+=(a.Y-b.Y)*(a.Z+b.Z);
              ny+=(a.Z-b.Z)*(a.X+b.X);
              nz+=(a.X-b.X)*(a.Y+b.Y);
            }
            // Picks the dominant normal component, and a tie goes to the later axis, e.g. |nx| =
            // |ny| = |nz| selects 2 (Z).
            var axis=Math.Abs(nx)>Math.Abs(ny)
              ? (Math.Abs(nx)>Math.Abs(nz)?0:2)
              : (Math.Abs(ny)>Math.Abs(nz)?1:2);
            // The face is projected onto the two axes other than the dominant one, which gives a
            // planar mapping with the least distortion.
            var coordinates=faceRing.Select(p=>axis switch
            {
              0=>(U:p.Y,V:p.Z),
              1=>(U:p.X,V:p.Z),
              _=>(U:p.X,V:p.Y),
            }).ToArray();
            double minU=coordinates.Min(p=>p.U),minV=coordinates.Min(p=>p.V);
            // The 1e-12 floor prevents division by zero when the ring has no extent along a
            // projected axis.
            double du=Math.Max(1e-12,coordinates.Max(p=>p.U)-minU),dv=Math.Max(1e-12,coordinates.Max(p=>p.V)-minV);
            // UVs are normalized to 0..1 over the ring's bounds, e.g. U spanning 10..30 maps a
            // point at 20 to 0.5.
            fillPart.UV.AddRange(coordinates.Select(p=>((p.U-minU)/du,(p.V-minV)/dv)));
          }
        }
      }
    }
    for(var gi=0; gi<project.Superficies.Groups.Count; gi++)
    {
      var g=project.Superficies.Groups[gi];
      if(!Visible(g)) continue;
      BeginGroup(TipoEntidad.Superficie,gi,g.Name);
      foreach(var segment in project.Superficies.GetSegmentsOfGroup(gi))
      {
        cancellation.ThrowIfCancellationRequested();
        Line($"SUP {gi+1} {g.Name}",segment.StartPoint,segment.EndPoint,PartColor(g.ColorArgb));
      }
    }
    // Each point adds one vertex and its own index to the group's shared Points part, with the
    // colour passed through UnitActivityAppearance.Apply together with the point's active flag.
    for(var gi=0;gi<project.Puntos.Groups.Count;gi++) { var g=project.Puntos.Groups[gi]; if(!Visible(g)) continue; BeginGroup(TipoEntidad.Punto,gi,g.Name);
      foreach(var p in project.Puntos.GetPointsOfGroup(gi)) { cancellation.ThrowIfCancellationRequested(); var part=Part($"PTS {gi+1} {g.Name}",Primitive.Points,PartColor(UnitActivityAppearance.Apply(g.UseGroupColor?g.ColorArgb:p.ColorArgb,p.Active)));part.Indices.Add(part.Positions.Count);part.Positions.Add(p.Position);} }
    for(var gi=0;gi<project.Triangulos.Groups.Count;gi++) { var g=project.Triangulos.Groups[gi]; if(!Visible(g)) continue; BeginGroup(TipoEntidad.Triangulo,gi,g.Name);
      // For each part, maps source vertex indices to local indices, so a vertex shared by
      // triangles in the same part is stored once.
      var map=new Dictionary<ScenePart,Dictionary<int,int>>();
      foreach(var t in project.Triangulos.GetTrianglesOfGroup(gi)) { cancellation.ThrowIfCancellationRequested();
        // Zero means unset, so the colour falls back from render colour, to triangle colour, to
        // group colour.
        var color = t.RenderColorArgb != 0 ? t.RenderColorArgb : (t.ColorArgb != 0 ? t.ColorArgb : g.ColorArgb);
        var part=Part($"T3 {gi+1} {g.Name}",Primitive.Mesh,PartColor(color,g.Opacity));
        if(!map.TryGetValue(part,out var verts)) map[part]=verts=new Dictionary<int,int>();
        // Example: two triangles in one part share vertex 7; the first appends its position and
        // maps 7 to 0, and the second reuses index 0.
        foreach(var source in new[]{t.V0,t.V1,t.V2}) { if(!verts.TryGetValue(source,out var target)) { target=part.Positions.Count;verts[source]=target;part.Positions.Add(project.Triangulos.Vertices[source].Position);} part.Indices.Add(target); }
      }
      // Hidden layers are dropped and the rest are sorted by Order; the single legacy raster path
      // is used only when no layers are defined at all.
      var layers=g.TextureLayers.Where(l=>l.Visible).OrderBy(l=>l.Order).ToList();
      if(g.TextureLayers.Count==0&&!string.IsNullOrWhiteSpace(g.TextureRasterPath)) layers.Add(new TriangleTextureLayer{RasterPath=g.TextureRasterPath,Opacity=g.TextureOpacity});
      // A group with more than eight texture layers is rejected.
      if(layers.Count>8) throw new InvalidDataException(Pdf3DExporter.T("TooManyTextureLayers"));
      foreach(var layer in layers)
      {
        // The layer's raster is found by file path, ignoring case, and a missing raster throws.
        var raster=project.Rasters.Images.FirstOrDefault(r=>string.Equals(r.FilePath,layer.RasterPath,StringComparison.OrdinalIgnoreCase));
        if(raster is null) throw new FileNotFoundException(Pdf3DExporter.T("MissingTexture")+" "+layer.RasterPath,layer.RasterPath);
        var source=CachedTexture(raster.FilePath,layer.Opacity);
        // The copied image is opened so the UVs can account for its padded size.
        using var image=Image.FromFile(source);
        foreach(var part in map.Keys.ToArray())
        {
          var uv=new List<(double,double)>();
          foreach(var point in part.Positions)
          {
            if(!raster.TryWorldToPixel(point.X,point.Y,out var px,out var py)) throw new InvalidDataException(Pdf3DExporter.T("InvalidRaster"));
            // UVs aim inside the one-pixel transparent border that CopyTexture adds, e.g. width
            // 102, PixelWidth 100, px 50 gives (1+50)/102 = 0.5; V is flipped because pixel rows
            // grow downward.
            uv.Add(((1+px/raster.PixelWidth*(image.Width-2))/image.Width,(1+(1-py/raster.PixelHeight)*(image.Height-2))/image.Height));
          }
          // Every part of the group gets one SceneTexture per layer, in layer order.
          part.Layers.Add(new SceneTexture(source,uv));
        }
      }
    }
    for(var gi=0;gi<project.Bloques.Groups.Count;gi++) { var g=project.Bloques.Groups[gi]; if(!Visible(g)) continue; BeginGroup(TipoEntidad.Bloque,gi,g.Name);
      // Inactive blocks are skipped.
      foreach(var b in project.Bloques.GetBlocksOfGroup(gi)) { cancellation.ThrowIfCancellationRequested(); if(!b.Active) continue;
        var part=Part($"BLK {gi+1} {g.Name}",Primitive.Mesh,PartColor(b.ColorArgb==0?g.ColorArgb:b.ColorArgb,g.Opacity));
        // DrawSizePercent scales the corners, e.g. 80 gives a factor of 0.8.
        var first=part.Positions.Count; var sizeFactor=g.DrawSizePercent/100d;
        // The corners are reordered so that positions 0-3 and 4-7 form two rings of four, which is
        // the layout the index table below expects.
        foreach(var i in new[]{0,1,3,2,4,5,7,6}) part.Positions.Add(BlockSolid.Corner(b,i,sizeFactor));
        // Twelve triangles: two for each ring face, then two for each side joining ring vertices
        // i, i+1 to i+5, i+4.
        foreach(var tri in new[]{0,2,1,0,3,2,4,5,6,4,6,7,0,1,5,0,5,4,1,2,6,1,6,5,2,3,7,2,7,6,3,0,4,3,4,7}) part.Indices.Add(first+tri);
      }
    }
    for(var gi=0;gi<project.Sondeos.Groups.Count;gi++) { var g=project.Sondeos.Groups[gi]; if(!Visible(g)) continue; BeginGroup(TipoEntidad.Sondeo,gi,g.Name);
      foreach(var s in project.Sondeos.GetSondeosOfGroup(gi)) { cancellation.ThrowIfCancellationRequested();
        var name=$"SON {gi+1} {g.Name} / {s.Nombre}";
        // The label prefers the name over the Id, and line breaks become spaces, so the label
        // draws on one line.
        var raw=string.IsNullOrWhiteSpace(s.Nombre)?s.Id:s.Nombre;
        var label=(raw??"").Replace('\r',' ').Replace('\n',' ').Trim();
        // The label sits at the last trajectory point or at the collar, and the current entity is
        // stored with it because `entity` changes before the labels are drawn.
        if(label.Length>0) boreholeLabels.Add((entity,name+" / label",label,
          s.Puntos3D.Count>0?s.Puntos3D[^1]:new Point3D(s.X0,s.Y0,s.Z0)));
        if(g.DrawAxis)
          for(int i=1;i<s.Puntos3D.Count;i++) Line(name,s.Puntos3D[i-1],s.Puntos3D[i],PartColor(g.ColorArgb));
        if(g.DrawLithology)
          foreach(var interval in s.Lithologias)
            Cylinder(Part(name+" / "+interval.Valor,Primitive.Mesh,BoreholeInk(interval.ColorArgb)),interval.PuntoInicio,interval.PuntoFin,
              Math.Max(0.0005,g.LithologyWidth/2));
        if(g.DrawAssays)
          foreach(var interval in s.Assays)
          {
            // There are at most two displays, right in sector 0 and left in sector 1; an empty
            // FieldName falls back to the colour field name, and displays whose field is not found
            // are dropped.
            var displays=new[]{(g.RightAssayDisplay,g.ColorFieldName1,0),(g.LeftAssayDisplay,g.ColorFieldName2,1)}
              .Where(d=>d.Item1!=null&&d.Item1.Enabled)
              .Select(d=>(d.Item1,d.Item3,FieldIndex:g.AssayFields.FindIndex(f=>string.Equals(f.Name,
                string.IsNullOrEmpty(d.Item1.FieldName)?d.Item2:d.Item1.FieldName,StringComparison.OrdinalIgnoreCase)))).Where(d=>d.FieldIndex>=0).ToArray();
            foreach(var (setting,sectorIndex,fieldIndex) in displays)
            {
              var value=interval.GetAssayValue(fieldIndex);
              // The value must be present, not DBNull, and parse as an invariant-culture float;
              // otherwise this display is skipped for this interval.
              if(value?.Value is null||value.Value is DBNull||!double.TryParse(Convert.ToString(value.Value,
                System.Globalization.CultureInfo.InvariantCulture),System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture,out var numericValue))continue;
              var width=setting.CalculateDisplayWidth(numericValue);
              if(!double.IsFinite(width)||width<=0)continue;
              // With two displays each one draws a half cylinder, right over 0..π and left over
              // π..2π; a single display draws a full cylinder.
              var sweep=displays.Length==2?Math.PI:Math.PI*2;
              Cylinder(Part(name+" / "+g.AssayFields[fieldIndex].Name,
                Primitive.Mesh,BoreholeInk(value.ColorArgb)),interval.PuntoInicio,interval.PuntoFin,width,
                displays.Length==2?sectorIndex*Math.PI:0,sweep);
            }
          }
        // A borehole with fewer than two trajectory points is drawn as a single point at its
        // collar.
        if(s.Puntos3D.Count<2) { var p=Part(name,Primitive.Points,PartColor(g.ColorArgbInicio));p.Indices.Add(p.Positions.Count);p.Positions.Add(new Point3D(s.X0,s.Y0,s.Z0)); }
      } }
    for(var gi=0;gi<project.Rasters.Groups.Count;gi++) { var g=project.Rasters.Groups[gi]; if(!Visible(g)) continue; BeginGroup(TipoEntidad.Imagen,gi,g.Name);
      foreach(var r in project.Rasters.GetRastersOfGroup(gi).Where(r=>r.Visible)) { cancellation.ThrowIfCancellationRequested();
        // Raster quads bypass Part, so they are never merged; their alpha is the product of group
        // opacity and raster opacity.
        var part=new ScenePart{Entity=entity,Name=$"IMG {gi+1} {g.Name}",Primitive=Primitive.Mesh,Color=PartColor(Color.White.ToArgb(),g.Opacity*r.Opacity)};
        part.Texture=CachedTexture(r.FilePath);part.Positions.AddRange(r.GetWorldCorners());
        // UVs are inset by one texel on each side so the transparent border added by CopyTexture
        // is not sampled.
        using var image=Image.FromFile(part.Texture);double u=1d/image.Width,v=1d/image.Height;
        part.Indices.AddRange(new[]{0,2,1,0,3,2});part.UV.AddRange(new[]{(u,1-v),(1-u,1-v),(1-u,v),(u,v)});scene.Parts.Add(part);
      } }
    // Stays at 100 when the scene has no positions, because min.X then remains infinite.
    var size=100d;
    var min=(X:double.PositiveInfinity,Y:double.PositiveInfinity,Z:double.PositiveInfinity);
    var max=(X:double.NegativeInfinity,Y:double.NegativeInfinity,Z:double.NegativeInfinity);
    foreach(var p in scene.Parts.SelectMany(p=>p.Positions))
    {
      min=(Math.Min(min.X,p.X),Math.Min(min.Y,p.Y),Math.Min(min.Z,p.Z));
      max=(Math.Max(max.X,p.X),Math.Max(max.Y,p.Y),Math.Max(max.Z,p.Z));
    }
    if(double.IsFinite(min.X))size=Math.Max(max.X-min.X,Math.Max(max.Y-min.Y,max.Z-min.Z));
    // World units per text pixel, e.g. a scene extent of 4500 gives 5; any extent below 1 gives
    // 1/900.
    var unit=Math.Max(1d,size)/900d;
    var boreholeNameStyle=RMFreeCore.Configuration.SondeoNameStyle.Current;
    // Converts the point size to pixels at 96 DPI, e.g. 9 pt becomes 12 px.
    using(var boreholeFont=new Font(boreholeNameStyle.SondeoNameFontFamily,
      (float)(boreholeNameStyle.SondeoNameFontSize*96d/72d),
      (boreholeNameStyle.SondeoNameBold?FontStyle.Bold:FontStyle.Regular)
      |(boreholeNameStyle.SondeoNameItalic?FontStyle.Italic:FontStyle.Regular),GraphicsUnit.Pixel))
      foreach(var label in boreholeLabels) { entity=label.Entity;
        AddText(label.Name,label.Position,label.Text,boreholeFont,Color.FromArgb(35,45,55),true); }
    for(var gi=0;gi<project.Notas.Groups.Count;gi++) { var g=project.Notas.Groups[gi]; if(!Visible(g)) continue; BeginGroup(TipoEntidad.Nota,gi,g.Name);
      foreach(var n in project.Notas.GetNotesOfGroup(gi)) { cancellation.ThrowIfCancellationRequested(); if(string.IsNullOrEmpty(n.Text)) continue;
        // The size is clamped to 1..512 pixels, and a blank family falls back to Arial.
        using var font=new Font(string.IsNullOrWhiteSpace(n.FontFamily)?"Arial":n.FontFamily,(float)Math.Clamp(n.FontSize,1d,512d),(n.Bold?FontStyle.Bold:FontStyle.Regular)|(n.Italic?FontStyle.Italic:FontStyle.Regular),GraphicsUnit.Pixel);
        AddText($"TXT {gi+1} {g.Name}",n.Position,n.Text,font,PartColor(g.UseGroupColor?g.ColorArgb:n.ColorArgb),false,n);
      } }
    // The warning is added once when any note group or borehole label was drawn.
    if(scene.Groups.ContainsKey(TipoEntidad.Nota)||boreholeLabels.Count>0)scene.Warnings.Add(Pdf3DExporter.T("TextConversion"));
    // Drops parts that received no indices, e.g. a part created for a lithology interval whose
    // Cylinder call added nothing.
    scene.Parts.RemoveAll(p=>p.Indices.Count==0);
    scene.Normalize();
    return scene;

    // Copies a texture into a PNG under a unique name: it is scaled so its longest side is at most
    // 4094, framed with a one-pixel transparent border, and its alpha is multiplied by the clamped
    // opacity through a colour matrix.
    string CopyTexture(string path,string directory,ExportScene scene,double opacity=1)
    {
      if(!File.Exists(path)) throw new FileNotFoundException(Pdf3DExporter.T("MissingTexture")+" "+path,path);
      var target=Path.Combine(directory,$"image-{Guid.NewGuid():N}.png");
      using var image=LoadTexture(path,out var width,out var height);
      // Example: 8188×2000 gives a scale of 0.5, an inner size of 4094×1000 and a saved bitmap of
      // 4096×1002.
      double scale=Math.Min(1d,4094d/Math.Max(image.Width,image.Height));int innerWidth=Math.Max(1,(int)(image.Width*scale)),innerHeight=Math.Max(1,(int)(image.Height*scale));
      using(var bitmap=new Bitmap(innerWidth+2,innerHeight+2)){using(var graphics=Graphics.FromImage(bitmap)){graphics.Clear(Color.Transparent);using(var attributes=new ImageAttributes()){attributes.SetColorMatrix(new ColorMatrix{Matrix33=(float)Math.Clamp(opacity,0,1)});graphics.DrawImage(image,new Rectangle(1,1,innerWidth,innerHeight),0,0,image.Width,image.Height,GraphicsUnit.Pixel,attributes);}}bitmap.Save(target,ImageFormat.Png);
      // The warning compares the original size reported by LoadTexture, not the size of the
      // downsampled image.
      if(Math.Max(width,height)>4094)scene.Warnings.Add(Pdf3DExporter.T("ReducedTexture")+" "+Path.GetFileName(path));}
      return target;
    }
    // Tries GDAL first, reading the whole image downsampled to at most 4096 on its longest side;
    // any failure except cancellation falls back to Image.FromFile, and the out values always give
    // the source size.
    static Image LoadTexture(string path,out int width,out int height)
    {
      try
      {
        OSGeo.GDAL.Gdal.AllRegister();
        using var dataset=OSGeo.GDAL.Gdal.Open(path,OSGeo.GDAL.Access.GA_ReadOnly);
        width=dataset.RasterXSize;height=dataset.RasterYSize;
        // The geotransform treats pixels as world units, with its origin at the top-left (0,
        // height) and Y decreasing downward.
        var geotransform=new RasterImageEntity{FilePath=path,PixelWidth=width,PixelHeight=height,GT0=0,GT1=1,GT3=height,GT5=-1};
        double scale=Math.Min(1d,4096d/Math.Max(width,height));
        var rendered=MelviLor.RasterRenderService.ReadWindow(geotransform,0,0,width,height,Math.Max(1,(int)(width*scale)),Math.Max(1,(int)(height*scale)));
        if(rendered?.Bitmap!=null)return rendered.Bitmap;
      }
      catch(Exception exception) when(exception is not OperationCanceledException){}
      var fallback=Image.FromFile(path);width=fallback.Width;height=fallback.Height;
      return fallback;
    }
    // Builds a cylinder or an angular sector around segment a-b: u is horizontal and perpendicular
    // to the axis, v is the cross product of the axis and u, and the ring vertices at a and b are
    // followed by the two centres used for the end caps.
    void Cylinder(ScenePart part,Point3D a,Point3D b,double radius,double startAngle=0,double sweep=Math.PI*2)
    {
      double dx=b.X-a.X,dy=b.Y-a.Y,dz=b.Z-a.Z,length=Math.Sqrt(dx*dx+dy*dy+dz*dz);
      // A segment of zero length adds nothing.
      if(length<=1e-10) return;dx/=length;dy/=length;dz/=length;
      double ux=-dy,uy=dx,uz=0,un=Math.Sqrt(ux*ux+uy*uy);
      // For a vertical axis the perpendicular has zero length, so the X axis is used instead.
      if(un<1e-8){ux=1;uy=0;un=1;}ux/=un;uy/=un;
      double vx=dy*uz-dz*uy,vy=dz*ux-dx*uz,vz=dx*uy-dy*ux;
      // A sweep above 1.99π counts as full: 20 steps with the ring closed by wrap-around; a
      // partial sweep uses 10 steps and 11 vertices per ring.
      bool full=sweep>Math.PI*1.99;
      int steps=full?20:10,count=full?steps:steps+1,first=part.Positions.Count;
      foreach(var center in new[] { a,b })
        for(int i=0;i<count;i++)
        {
          var angle=startAngle+i*sweep/steps;
          var c=Math.Cos(angle)*radius;var s=Math.Sin(angle)*radius;
          part.Positions.Add(new Point3D(center.X+ux*c+vx*s,center.Y+uy*c+vy*s,center.Z+uz*c+vz*s));
        }
      part.Positions.Add(a);part.Positions.Add(b);
      for(int i=0;i<steps;i++)
      {
        // Wraps to 0 only for a full ring, where count equals steps; in a partial sector i+1 never
        // reaches count.
        int n=(i+1)%count;
        // Each step adds two side triangles plus one fan triangle on each cap, using the centres
        // stored at first+2*count and first+2*count+1.
        part.Indices.AddRange(new[]{first+i,first+n,first+count+n,first+i,first+count+n,first+count+i,
          first+2*count,first+n,first+i,first+2*count+1,first+count+i,first+count+n});
      }
      // Closes an open sector with a quad joining the first and last ring vertices at both ends.
      if(!full) part.Indices.AddRange(new[]{first,first+count-1,first+2*count-1,first,first+2*count-1,first+count});
    }
    // Parts are merged by entity, name, primitive and colour, so items with the same key share one
    // part. BeginGroup must run before Part so the right entity is used.
    ScenePart Part(string name,Primitive type,Color color)
    { var key=(entity,name,type,color.ToArgb()); if(!cache.TryGetValue(key,out var part)){part=new ScenePart{Entity=entity,Name=name,Primitive=type,Color=color};cache.Add(key,part);scene.Parts.Add(part);} return part; }
    string CachedTexture(string path,double opacity=1)
    {
      // Relative paths are resolved first, so different spellings of the same file share one copy.
      var key=(Path.GetFullPath(path),opacity);
      if(!images.TryGetValue(key,out var target))
        images[key]=target=CopyTexture(path,directory,scene,opacity);
      return target;
    }
    static bool Visible(IEntityGroup g)=>g.Visible&&!g.Deleted;
    // Scales the colour's alpha by the opacity and clamps it to 0..255, e.g. 255 × 0.4 gives 102;
    // a colour whose alpha is 0 stays fully transparent.
    static Color PartColor(int argb,double opacity=1)=>Color.FromArgb((int)Math.Clamp(Color.FromArgb(argb).A*opacity,0,255),Color.FromArgb(argb));
    // Con canal alfa el valor es ARGB; sin él se interpreta como OLE (0x00BBGGRR).
    static Color BoreholeInk(int value)=>((uint)value&0xFF000000)!=0
      ?Color.FromArgb(value):ColorTranslator.FromOle(value);
    // BeginGroup sets the entity for all following parts and counts groups per type.
    void BeginGroup(TipoEntidad type,int index,string name) { entity=new SceneEntity(type,index,name);scene.Groups[type]=scene.Groups.TryGetValue(type,out var n)?n+1:1;cancellation.ThrowIfCancellationRequested(); }
    // Appends two vertices and two indices to the merged Lines part for this name and colour.
    void Line(string name,Point3D a,Point3D b,Color color) { var p=Part(name,Primitive.Lines,color);var first=p.Positions.Count;p.Positions.AddRange(new[]{a,b});p.Indices.AddRange(new[]{first,first+1}); }
    // Renders the text, or the note's own bitmap, into a PNG and places it as a textured quad that
    // is flagged to face the camera.
    void AddText(string name,Point3D position,string text,Font font,Color color,bool halo=false,NoteEntity? note=null)
    {
      cancellation.ThrowIfCancellationRequested();
      using var measure=new Bitmap(1,1);using var g=Graphics.FromImage(measure);using var format=new StringFormat(StringFormat.GenericTypographic);format.FormatFlags|=StringFormatFlags.NoWrap|StringFormatFlags.MeasureTrailingSpaces;
      // A halo needs a wider margin, 10 px instead of 4.
      var estimate=g.MeasureString(text,font,int.MaxValue,format);var outline=halo?10:4;
      // A plain-text bitmap is sized from the measured text plus margins, with each side clamped
      // to 8..4096 pixels.
      using var bitmap=note.HasValue
        ?MelviLor.NoteDrawing.CreateBitmap(note.Value,color)
        :new Bitmap(Math.Clamp((int)Math.Ceiling(estimate.Width)+outline+4,8,4096),
          Math.Clamp((int)Math.Ceiling(estimate.Height)+8,8,4096));
      // A halo strokes the glyph outlines with a 2.5 px white pen at alpha 230 and then fills
      // them, which keeps labels readable over geometry.
      if(!note.HasValue){using var raster=Graphics.FromImage(bitmap);raster.Clear(Color.Transparent);using var brush=new SolidBrush(color);if(halo){raster.SmoothingMode=SmoothingMode.AntiAlias;using var path=new GraphicsPath();path.AddString(text,font.FontFamily,(int)font.Style,font.Size,new PointF(outline,4),format);using var haloPen=new Pen(Color.FromArgb(230,Color.White),2.5f){LineJoin=LineJoin.Round};raster.DrawPath(haloPen,path);raster.FillPath(brush,path);}else raster.DrawString(text,font,brush,new PointF(outline,4),format);}
      // The file name uses the part count, which grows by one with each call, so each text image
      // gets its own file.
      var texture=Path.Combine(directory,$"text-{scene.Parts.Count}.png");bitmap.Save(texture,ImageFormat.Png);
      var part=new ScenePart{Entity=entity,Name=name,Primitive=Primitive.Mesh,Color=Color.White,Texture=texture,FaceCamera=true,TextWorldUnitsPerPixel=unit};
      // Corner sends x along (r, r, 0) and y along (-u, u, 2u); both are unit vectors and
      // orthogonal, so the quad measures w by h in world units and hangs downward from the
      // position.
      double w=bitmap.Width*unit,h=bitmap.Height*unit;double r=1/Math.Sqrt(2),u=1/Math.Sqrt(6);
      Point3D Corner(double x,double y)=>new(position.X+r*x-u*y,position.Y+r*x+u*y,position.Z+2*u*y);
      part.Positions.AddRange(new[]{Corner(0,0),Corner(w,0),Corner(w,-h),Corner(0,-h)});
      // V runs from 1 at the top edge to 0 at the bottom edge, so the image appears upright.
      part.Indices.AddRange(new[]{0,2,1,0,3,2});part.UV.AddRange(new[]{(0d,1d),(1d,1d),(1d,0d),(0d,0d)});scene.Parts.Add(part);
    }
  }
}
