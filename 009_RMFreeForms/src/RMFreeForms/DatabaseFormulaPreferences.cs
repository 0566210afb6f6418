/*
 * Keeps the last accepted formula for each database engine in a JSON dictionary keyed by the enum
 * name. Reads treat a missing or malformed file as empty. Writes re-read the file, update one key,
 * write a unique temp file and move it over the target. A static lock serializes reads and writes
 * across all instances in the process.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using RMFreeCore.Common;
using RMFreeCore.Models;
namespace RMFreeForms
{
public sealed class DatabaseFormulaPreferences
{
private readonly string path;
private static readonly object Gate = new object();
public DatabaseFormulaPreferences(string path = null)
=> this.path = path ?? Path.Combine(RecMinPaths.AppDrawPath,
"DatabaseFormulas.json");
private Dictionary<string,string> Read()
{
// A file containing JSON null also yields an empty dictionary rather than null.
try { return JsonSerializer.Deserialize<Dictionary<string,string>>(File.ReadAllText(path)) ?? new(); }
catch(Exception ex) when(ex is IOException || ex is UnauthorizedAccessException || ex is JsonException) { return new(); }
}
public string Last(BlockDatabaseType type)
{ lock(Gate) return Read().GetValueOrDefault(type.ToString(), ""); }
public bool Remember(BlockDatabaseType type, string formula)
{
// The GUID makes the temp name unique, so no leftover file from a failed write gets reused; the
// finally block deletes it if the move did not happen.
lock(Gate){ string temp=path+"."+Guid.NewGuid().ToString("N")+".tmp";
try { var s=Read(); s[type.ToString()]=formula;
Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path))!);
// Moving with overwrite swaps in the new content in one step instead of rewriting the target file
// in place.
File.WriteAllText(temp,JsonSerializer.Serialize(s)); File.Move(temp,path,true); return true; }
catch(Exception ex) when(ex is IOException || ex is UnauthorizedAccessException) { return false; }
finally{ try { if(File.Exists(temp)) File.Delete(temp); } catch(IOException){} catch(UnauthorizedAccessException){} }
}
}
}
}
