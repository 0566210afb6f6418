using GarmeRen;
namespace QuavaRex.Dxf{internal interface IProjectGeometryWriter{int Color{get;set;}void BeginGroup(GarmeRen.IEntityGroup group,string type,int index);void Line(Point3D a,Point3D b);void Point(Point3D p);void Face(Point3D a,Point3D b,Point3D c,Point3D d);void Text(Point3D p,string text,double height=1);}}
