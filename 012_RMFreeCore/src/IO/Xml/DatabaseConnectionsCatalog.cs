/*
 * Loads connection entries from a schema and data XML pair in a catalog directory and normalizes
 * their columns, types and ports. Each row's decrypted password is kept in an extra editor-only
 * column. Add and Remove check the deposits list so codes in use are not reused or dropped. Save
 * works under a mutex keyed by the directory and refuses if the files changed since loading. It
 * validates every row, re-encrypts passwords into a copy without the editor column, and swaps temp
 * files in. TestAsync opens a live connection to check the settings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Data;
using System.Data.Common;
using MySqlConnector;
using Npgsql;
using System.Security.Cryptography;
using RMFreeCore.Common;
using RMFreeCore.Models;
using RMFreeCore.Security;
namespace RMFreeCore.IO.Xml;
public sealed class DatabaseConnectionsCatalog
{
 /// <summary>
 /// Holds plaintext passwords while editing; Save drops this column from what it writes.
 /// </summary>
 public const string PasswordColumn = "_EDITOR_PASSWORD";
 private readonly string schema,data;
 private string revision;
 /// <summary>
 /// Codes present at load or last save; unparseable codes count as 0.
 /// </summary>
 private HashSet<int> originalCodes = [];
 public string DirectoryPath { get; }
 public DataTable Table { get; }
 public DatabaseConnectionsCatalog(RecMinUserStorage? storage=null)
 { DirectoryPath=(storage??RecMinUserStorage.Default).CatalogDirectory;
 schema=Path.Combine(DirectoryPath,"CONNECTIONS_SERVER_schema.xml"); data=Path.Combine(DirectoryPath,"CONNECTIONS_SERVER_data.xml");
 Table=new DataTable(); Table.ReadXmlSchema(schema); Table.ReadXml(data);
 foreach(string c in new[]{"NOMBRE","CODIGO","HOST","PORT","USER","PASSWORDCRP","TIPO","DATABASE"}.Where(c=>!Table.Columns.Contains(c))) Table.Columns.Add(c,typeof(string));
 // A non-string PORT column is rebuilt as a string column at the same ordinal, with values copied
 // as invariant-culture text. MaxLength -1 removes the length limit on the edited columns.
 if(Table.Columns["PORT"]!.DataType!=typeof(string)){int ordinal=Table.Columns["PORT"]!.Ordinal; DataColumn replacement=Table.Columns.Add("_EDITOR_PORT",typeof(string)); foreach(DataRow r in Table.Rows)r[replacement]=Text(r,"PORT"); Table.Columns.Remove("PORT"); replacement.ColumnName="PORT"; replacement.SetOrdinal(ordinal);} foreach(string c in new[]{"NOMBRE","HOST","PORT","USER","TIPO","DATABASE","PASSWORDCRP"}) Table.Columns[c]!.MaxLength=-1;
 Table.Columns.Add(PasswordColumn,typeof(string));
 // Type spellings are matched case-insensitively, so "MariaDb" becomes "MySQL (MariaDB)"; any
 // other value is left as read.
 foreach(DataRow r in Table.Rows){string t=Text(r,"TIPO").Trim(); if(t.Equals("MariaDb",StringComparison.OrdinalIgnoreCase) || t.Equals("MySQL (MariaDB)",StringComparison.OrdinalIgnoreCase)) r["TIPO"]="MySQL (MariaDB)"; else if(t.Equals("PostgreSQL",StringComparison.OrdinalIgnoreCase)) r["TIPO"]="PostgreSQL"; else if(t.Equals("MySQL",StringComparison.OrdinalIgnoreCase)) r["TIPO"]="MySQL";
  // An empty port defaults to 5432 for PostgreSQL and to 3306 for any other type.
  if(string.IsNullOrWhiteSpace(Text(r,"PORT")))r["PORT"]=Text(r,"TIPO").Equals("PostgreSQL",StringComparison.OrdinalIgnoreCase)?"5432":"3306";
  // A non-empty PASSWORDCRP is decrypted; otherwise the plain PASSWORD column is used.
  string enc=Text(r,"PASSWORDCRP"); r[PasswordColumn]=string.IsNullOrWhiteSpace(enc)?Text(r,"PASSWORD"):AesLegacy.DecryptPasswordCrp(enc);}
 // AcceptChanges runs after normalization, so these load-time rewrites do not count as pending
 // edits.
 originalCodes=Table.Rows.Cast<DataRow>().Select(r=>int.TryParse(Text(r,"CODIGO"),out var value)?value:0).ToHashSet(); Table.AcceptChanges();revision=Revision();
 }
 /// <summary>
 /// Returns "" when the column is absent or the value is DBNull.
 /// </summary>
 public static string Text(DataRow row,string column)=>row.Table.Columns.Contains(column)&&!row.IsNull(column) ? Convert.ToString(row[column],System.Globalization.CultureInfo.InvariantCulture)??"" : "";
 /// <summary>
 /// The new code is one above the highest code among live rows and deposit connection ids. For
 /// example, rows 3 and 7 with a deposit pointing at 9 give 10. checked throws on overflow.
 /// </summary>
 public DataRow Add(){DataRow row=Table.NewRow();int next=Table.Rows.Cast<DataRow>().Where(r=>r.RowState!=DataRowState.Deleted).Select(r=>int.TryParse(Text(r,"CODIGO"),out var v)?v:0).DefaultIfEmpty(0).Max();next=Math.Max(next,DepositsXmlReader.LoadDeposits(DirectoryPath).Select(p=>p.IdConnection).DefaultIfEmpty(0).Max());row["CODIGO"]=checked(next+1);row["NOMBRE"]="";row["HOST"]="localhost";row["PORT"]="5432";row["TIPO"]="PostgreSQL";row[PasswordColumn]="";Table.Rows.Add(row);return row;}
 /// <summary>
 /// Access deposits are ignored, and deposits are reloaded from disk on each call.
 /// </summary>
 public bool IsReferenced(DataRow row)=>int.TryParse(Text(row,"CODIGO"),out int id)&&DepositsXmlReader.LoadDeposits(DirectoryPath).Any(p=>!p.IsAccess&&p.IdConnection==id);
 public void Remove(DataRow row){if(IsReferenced(row))throw new ArgumentException("Referenced");Table.Rows.Remove(row);}
 public static ConnectionInfo Connection(DataRow row)=>new(){Nombre=Text(row,"NOMBRE"),Host=Text(row,"HOST"),Port=Text(row,"PORT"),User=Text(row,"USER"),Password=Text(row,PasswordColumn),Tipo=Text(row,"TIPO"),Database=Text(row,"DATABASE")};
 /// <summary>
 /// The port must parse to an integer from 1 to 65535.
 /// </summary>
 public static void Validate(ConnectionInfo connection){if(string.IsNullOrWhiteSpace(connection.Nombre)||string.IsNullOrWhiteSpace(connection.Host)||!int.TryParse(connection.Port,out int p)||p<1||p>IPEndPoint.MaxPort||!new[]{"PostgreSQL","MySQL","MySQL (MariaDB)","MariaDb"}.Contains(connection.Tipo,StringComparer.OrdinalIgnoreCase))throw new ArgumentException("Invalid");}
 /// <summary>
 /// Both files are joined with a NUL separator, so a change in either file changes the hash.
 /// </summary>
 private string Revision()=>Convert.ToHexString(SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(File.ReadAllText(schema)+"\0"+File.ReadAllText(data))));
 public void Save()
 {
  // The directory's full path is uppercased before hashing, so paths differing only in case share
  // one lock.
  string mutexName=@"Local\RecMinXConnections-"+Convert.ToHexString(SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(Path.GetFullPath(DirectoryPath).ToUpperInvariant())));
  using var mutex=new Mutex(false,mutexName);
  bool locked=false;
  try
  {
  // An abandoned mutex is still owned by this thread, so Save proceeds.
  try{locked=mutex.WaitOne(TimeSpan.FromSeconds(5));}catch(AbandonedMutexException){locked=true;}
  // A five-second timeout or files altered since the last load or save both abort the save.
  if(!locked||Revision()!=revision)throw new InvalidOperationException("Changed");
  var names=new HashSet<string>(StringComparer.CurrentCultureIgnoreCase);var ids=new HashSet<int>();
  // Names are compared trimmed and case-insensitive under the current culture; codes must be
  // non-negative and unique.
  foreach(DataRow r in Table.Rows){Validate(Connection(r));if(!names.Add(Text(r,"NOMBRE").Trim()))throw new ArgumentException("Duplicate");int id;if(!int.TryParse(Text(r,"CODIGO"),out id)||id<0||!ids.Add(id))throw new ArgumentException("InvalidCode");}
  // Rejects the save when a non-Access deposit uses a code that existed before but is now missing.
  if(DepositsXmlReader.LoadDeposits(DirectoryPath).Any(p=>!p.IsAccess&&originalCodes.Contains(p.IdConnection)&&!ids.Contains(p.IdConnection))) throw new ArgumentException("Referenced");
  using var clean=Table.Copy(); clean.Columns.Remove(PasswordColumn);
  for(int i=0;i<Table.Rows.Count;i++)
  {
   clean.Rows[i]["PASSWORDCRP"]=AesLegacy.EncryptPasswordCrp(Text(Table.Rows[i],PasswordColumn));
   if(clean.Columns.Contains("PASSWORD"))clean.Rows[i]["PASSWORD"]="";
  }
  string suffix="."+Guid.NewGuid().ToString("N")+".tmp";
  var sTmp=schema+suffix; var dTmp=data+suffix;
  // The original bytes are kept in memory so a failed move can restore both files.
  byte[] os=File.ReadAllBytes(schema), od=File.ReadAllBytes(data);
  try
  {
  // Reading the temp files back checks that they parse before they replace the originals.
  clean.WriteXmlSchema(sTmp);clean.WriteXml(dTmp);using var check=new DataTable();check.ReadXmlSchema(sTmp);check.ReadXml(dTmp);
  // The revision and known codes are updated only after both moves succeed.
  try{File.Move(sTmp,schema,true);File.Move(dTmp,data,true);}catch{File.WriteAllBytes(schema,os);File.WriteAllBytes(data,od);throw;}revision=Revision();originalCodes=ids;Table.AcceptChanges();
  }
  finally{if(File.Exists(sTmp))File.Delete(sTmp);if(File.Exists(dTmp))File.Delete(dTmp);}
  }
  finally{if(locked)mutex.ReleaseMutex();}
 }
 public static async Task TestAsync(ConnectionInfo c,CancellationToken cancellation)
 {
  Validate(c);
  // PostgreSQL falls back to the "postgres" database; all other types use MySqlConnector. Pooling
  // is off so each test makes a fresh connection.
  using var connection=c.Tipo.Equals("PostgreSQL",StringComparison.OrdinalIgnoreCase)
   ? (DbConnection)new NpgsqlConnection(new NpgsqlConnectionStringBuilder{Host=c.Host,Port=int.Parse(c.Port),Username=c.User,Password=c.Password,Database=string.IsNullOrWhiteSpace(c.Database)?"postgres":c.Database,Timeout=8,Pooling=false}.ConnectionString)
   : new MySqlConnection(new MySqlConnectionStringBuilder{Server=c.Host,Port=uint.Parse(c.Port),UserID=c.User,Password=c.Password,Database=c.Database,ConnectionTimeout=8,Pooling=false}.ConnectionString);
  // The test succeeds if the open completes; disposal then closes the connection.
  await connection.OpenAsync(cancellation).ConfigureAwait(false);
 }
}
