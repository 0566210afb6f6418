/*
 * Checks an edited block table plan against its original snapshot and a target database, and turns
 * the edited fields back into column descriptions. Fields builds editable rows from a snapshot.
 * Column maps one row back to a column. Validate runs Column over every field not marked for
 * deletion, then checks names, types, geometry and model field references, throwing
 * ArgumentException with a message key at the first failure.
 */
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
namespace RMFreeCore.Data.Blocks;public static class BlockTableDefinition{internal static string StorageType(DbColumnInfo c, BlockDatabaseType kind)
{bool text=kind is BlockDatabaseType.MySql or BlockDatabaseType.PostgreSql or BlockDatabaseType.Firebird;
// On PostgreSQL any positive length gives VARCHAR. On MySQL and Firebird the length must be 16383
// or less: 20000 falls through to the converter there, but gives VARCHAR(20000) on PostgreSQL.
if(c.DataType==typeof(string) && c.MaxLength is >0 && text && (kind==BlockDatabaseType.PostgreSql||c.MaxLength<=16383))return "VARCHAR("+c.MaxLength+")";
// Copy makes a deep copy by a JSON round trip, so only what System.Text.Json serializes is carried
// over.
return BlockDatabaseConverter.StorageType(c,kind);}public static T Copy<T>(T value)=>JsonSerializer.Deserialize<T>(JsonSerializer.Serialize(value))!;
/// <summary>
/// Matching ignores case, so "IDX" is protected too.
/// </summary>
public static bool Protected(string name)=>new[]{"id","id1","idx","idy","idz"}.Contains(name,StringComparer.OrdinalIgnoreCase);
/// <summary>
/// Out-of-range metadata gets defaults: length outside 1..99999 becomes 255, precision outside
/// 1..28 becomes 18, scale outside 0..28 becomes 4. Indexed is set only by a single-column index on
/// exactly this name.
/// </summary>
public static List<BlockTableField> Fields(BlockTableSnapshot s)=>s.Columns.Select(c=>new BlockTableField{OriginalName=c.Name,Name=c.Name,Length=c.MaxLength is >0 and <100000?c.MaxLength!.Value:255,Precision=c.NumericPrecision is >0 and <=28?c.NumericPrecision!.Value:18,Scale=c.NumericScale is >=0 and <=28?c.NumericScale!.Value:4,Indexed=s.Indexes.Any(i=>i.Columns.Length==1 && i.Columns[0]==c.Name)}).ToList();
/// <summary>
/// "Keep" returns the original column unchanged, so a new field with no matching original cannot
/// use it.
/// </summary>
public static DbColumnInfo Column(BlockTableField f, BlockTableSnapshot original){var old=original.Columns.SingleOrDefault(c=>c.Name==f.OriginalName);if(f.Type=="Keep") return old??throw new ArgumentException("TableInvalidType");
var t=f.Type switch{"Int16"=>typeof(short),"Int32"=>typeof(int),"Int64"=>typeof(long),"Single"=>typeof(float),"Double"=>typeof(double),"Decimal"=>typeof(decimal),"Text"=>typeof(string),"Boolean"=>typeof(bool),"DateTime"=>typeof(System.DateTime),"Guid"=>typeof(System.Guid),"Binary"=>typeof(byte[]),_=> throw new ArgumentException("TableInvalidType")};
// Nullability comes from the original column, and new fields are nullable. Length is set only for
// text, and precision and scale only for decimal.
return new DbColumnInfo{Name=f.Name,DataType=t,IsNullable=old?.IsNullable??true,MaxLength=t==typeof(string)?f.Length:null,NumericPrecision=t==typeof(decimal)?f.Precision:null,NumericScale=t==typeof(decimal)?f.Scale:null};}
/// <summary>
/// Every original column must still appear, under its original name; renaming is rejected.
/// </summary>
public static DbColumnInfo[] Validate(BlockTablePlan plan,BlockDatabaseType target,bool cloning){var s=plan.Original;foreach(var original in s.Columns){var f=plan.Fields.SingleOrDefault(f=>f.OriginalName==original.Name)??throw new ArgumentException("TableChanged");if(f.Name!=original.Name)throw new ArgumentException("TableRenameNotSupported");
// Protected, auto-increment and read-only columns must stay undeleted with type "Keep".
if(Protected(f.Name)||original.IsAutoIncrement||original.IsReadOnly){if(f.Delete||f.Type!="Keep")throw new ArgumentException("TableProtectedField");continue;}}
// A field naming an original column absent from the snapshot means the plan was built from a
// different table.
if(plan.Fields.Any(f=>f.OriginalName is not null && !s.Columns.Any(c=>c.Name==f.OriginalName)))throw new ArgumentException("TableChanged");
var columns=plan.Fields.Where(f=>!f.Delete).Select(f=>Column(f,s)).ToArray();
// Names are compared case-sensitively only for PostgreSQL.
if(columns.Length==0||columns.Select(c=>c.Name).Distinct(target==BlockDatabaseType.PostgreSql?StringComparer.Ordinal:StringComparer.OrdinalIgnoreCase).Count()!=columns.Length)throw new ArgumentException("TableDuplicateField");
// The UTF-8 name limit is 63 bytes for MySQL, PostgreSQL and Firebird, and 64 otherwise.
foreach(var c in columns){if(string.IsNullOrWhiteSpace(c.Name)||c.Name.Any(char.IsControl)||System.Text.Encoding.UTF8.GetByteCount(c.Name)>(target is BlockDatabaseType.MySql or BlockDatabaseType.PostgreSql or BlockDatabaseType.Firebird?63:64))throw new ArgumentException("TableInvalidName");
// The storage type is computed, and its result discarded, for changed fields. When cloning, it is
// also computed for kept columns if the database kind differs or no native type is recorded.
if(plan.Fields.Single(f=>!f.Delete&&f.Name==c.Name).Type!="Keep"|| (cloning&&(target!=s.Source.TipoDb||!s.NativeColumns.ContainsKey(c.Name))))_=StorageType(c,target);
if(c.DataType==typeof(string)&&c.MaxLength is <0)throw new ArgumentException("TableInvalidType");
// For example, precision 10 with scale 12 is rejected.
if(c.DataType==typeof(decimal)&&c.NumericPrecision is not null&&(c.NumericPrecision<1||c.NumericPrecision>28||c.NumericScale<0||c.NumericScale>c.NumericPrecision))throw new ArgumentException("TableInvalidType");}
// Geometry may change on a table with rows only when cloning.
var m=plan.Metadata;if(new[]{m.OrigenX,m.OrigenY,m.OrigenZ,m.SizeX,m.SizeY,m.SizeZ}.Any(x=>!float.IsFinite(x))||m.SizeX<=0||m.SizeY<=0||m.SizeZ<=0)throw new ArgumentException("TableInvalidGeometry");if(!cloning&&s.Rows>0&&GeometryChanged(s.Metadata,m))throw new ArgumentException("TableHasRows");
foreach(var x in new[]{"idx","idy","idz"})if(!columns.Any(c=>c.Name.Equals(x,StringComparison.OrdinalIgnoreCase)))throw new ArgumentException("TableProtectedField");
// An exact name match wins over a case-insensitive one.
DbColumnInfo? ModelColumn(string name)=>columns.SingleOrDefault(c=>c.Name==name)??columns.SingleOrDefault(c=>c.Name.Equals(name,StringComparison.OrdinalIgnoreCase));
if(!string.IsNullOrEmpty(m.FieldWeight)){var weight=ModelColumn(m.FieldWeight);if(weight is null||!BlockDatabaseConverter.IsNumericModelField(weight))throw new ArgumentException("TableModelFields");}
if(!string.IsNullOrEmpty(m.FieldLithology)&&ModelColumn(m.FieldLithology) is null)throw new ArgumentException("TableModelFields");
if(!string.IsNullOrEmpty(m.FieldFactorVolume)){var fv=ModelColumn(m.FieldFactorVolume);if(fv is null||!BlockDatabaseConverter.IsNumericModelField(fv))throw new ArgumentException("TableModelFields");}
return columns;}
/// <summary>
/// Uses exact float comparison, so any difference counts as a change.
/// </summary>
public static bool GeometryChanged(BlockInfo a,BlockInfo b)=>a.OrigenX!=b.OrigenX||a.OrigenY!=b.OrigenY||a.OrigenZ!=b.OrigenZ||a.SizeX!=b.SizeX||a.SizeY!=b.SizeY||a.SizeZ!=b.SizeZ;}
