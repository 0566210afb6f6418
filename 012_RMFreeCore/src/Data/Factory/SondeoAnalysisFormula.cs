/*
 * Compiles a formula over sample columns into nested delegates. Each delegate is evaluated per
 * DataRow, and a null operand makes the whole result null. A recursive-descent parser reads the
 * text while it runs: Expression handles one optional comparison over Sum, Sum handles + and -,
 * Product handles * and /, and Unary handles signs, parentheses, numbers, function calls and
 * column references. The shared cursor pos only moves during construction; after that, Evaluate
 * just calls root. Preview evaluates the formula into a new table with hole name and interval,
 * Apply writes the results into an element column, and CreateElement adds and saves a catalog
 * element.
 */
using RMFreeCore.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace RMFreeCore.Data.Factory
{
    public sealed class SondeoAnalysisFormula
    {
        private readonly string text; private int pos;
        /// <summary>
        /// fields maps both column names and element names to a column, ignoring case. An empty
        /// value marks a name shared by elements with different columns.
        /// </summary>
        private readonly Dictionary<string,string> fields; private readonly bool missingZero;
        private delegate double? Node(DataRow row); private readonly Node root;

        private SondeoAnalysisFormula(string expression, IEnumerable<SondeoBatchElement> elements, bool nullAsZero)
        {
            text=expression; missingZero=nullAsZero;
            fields=new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase);
            foreach(SondeoBatchElement item in elements)
            {
                fields[item.Column]=item.Column;
                // If two elements named Au have columns c1 and c2, then "Au" maps to an empty
                // string, and referencing it throws UnknownElement.
                if(!fields.ContainsKey(item.Name)) fields[item.Name]=item.Column;
                else if(fields[item.Name]!=item.Column) fields[item.Name]="";
            }
            // Text left after a complete expression is rejected; for "1 2", parsing stops before
            // "2".
            Node parsed=Expression(); White(); if(pos!=text.Length) throw new ArgumentException("InvalidFormula"); root=r=>parsed(r);
        }
        public static SondeoAnalysisFormula Parse(string expression,IEnumerable<SondeoBatchElement> fields,bool missingZero=false)
        {
            if(expression.Length>4096) throw new ArgumentException("InvalidFormula");
            return new SondeoAnalysisFormula(expression,fields,missingZero);
        }
        private void White(){while(pos<text.Length&&char.IsWhiteSpace(text[pos]))pos++;}
        /// <summary>
        /// Skips whitespace, then consumes the token only if the text at pos starts with it
        /// exactly.
        /// </summary>
        private bool Eat(string token){White(); if(!text.AsSpan(pos).StartsWith(token,StringComparison.Ordinal))return false; pos+=token.Length; return true;}
        private Node Expression(int depth=0)
        {
            if(depth>64)throw new ArgumentException("InvalidFormula");
            Node left=Sum(depth+1);
            // Two-character operators are tried first so that ">=" is not read as ">" followed by
            // "=". Only one comparison is parsed, so "a<b<c" leaves "<c" unconsumed and fails.
            string[] operators={ ">=","<=","<>","!=",">","<","=" };
            // A true comparison yields 1 and a false one yields 0.
            foreach(string op in operators) if(Eat(op)){Node right=Sum(depth+1);return r=>{double? a=left(r);double? b=right(r);return a is null||b is null?null:op switch{">="=>a>=b,"<="=>a<=b,"<>" or "!="=>a!=b,">"=>a>b,"<"=>a<b,_=>a==b}?1:0;};}
            return left;
        }
        private Node Sum(int d)
        {
            Node n=Product(d);
            while(true)
            {
                // The loop builds left-associative trees, so "10-3-2" is (10-3)-2 = 5.
                if(Eat("+")){ Node l=n,r=Product(d); n=x=>{double? a=l(x),b=r(x); return a is null||b is null?null:a+b;};} else if(Eat("-")){ Node l=n,r=Product(d); n=x=>{double? a=l(x),b=r(x); return a is null||b is null?null:a-b;};} else break;
            }
            return n;
        }
        private Node Product(int d)
        {
            Node n=Unary(d);
            while(true)
            {
                // A zero divisor throws at evaluation time, even when the dividend is null; a null
                // divisor yields null.
                if(Eat("*")){ Node l=n,r=Unary(d); n=x=>{double? a=l(x),b=r(x); return a is null||b is null?null:a*b;};} else if(Eat("/")){ Node l=n,r=Unary(d); n=x=>{double? a=l(x),b=r(x); if(b==0.0)throw new ArgumentException("DivisionByZero"); return a is null||b is null?null:a/b;};} else break;
            }
            return n;
        }
        private Node Unary(int d)
        {
            // Depth grows only through parentheses, signs and function arguments, which bounds
            // recursion on nested input.
            if(d>64)throw new ArgumentException("InvalidFormula");
            if(Eat("+"))return Unary(d+1); if(Eat("-")){Node n=Unary(d+1);return x=>n(x) is {} v?-v:null;} if(Eat("(")){Node n=Expression(d+1);if(!Eat(")"))throw new ArgumentException("InvalidFormula");return n;} White();
            // Literals are unsigned, and a sign comes from Unary; ".5", "1." and "2e3" all match.
            Match number=Regex.Match(text[pos..],@"^(?:\d+(?:\.\d*)?|\.\d+)(?:[eE][+-]?\d+)?");
            if(number.Success){pos+=number.Length;double constant=double.Parse(number.Value,CultureInfo.InvariantCulture);return _=>constant;}
            string name;
            // A bracketed name may contain any character except ']', which allows spaces, and it
            // is never treated as a function call.
            if(Eat("[")){int s=pos;while(pos<text.Length&&text[pos]!=']')pos++;if(pos==text.Length)throw new ArgumentException("InvalidFormula");name=text[s..pos++];}
            else {int s=pos;while(pos<text.Length&&(char.IsLetterOrDigit(text[pos])||text[pos]=='_'))pos++;if(pos==s)throw new ArgumentException("InvalidFormula");name=text[s..pos];
                // Arguments are separated by ';' or ','. The function name is upper-cased, so
                // "round" and "ROUND" match.
                if(Eat("(")){List<Node> args=[];if(!Eat(")")){do args.Add(Expression(d+1)); while(Eat(";")||Eat(","));if(!Eat(")"))throw new ArgumentException("InvalidFormula");}name=name.ToUpperInvariant();int count=args.Count;
                    // Only the chosen branch is evaluated; a null condition yields null.
                    if(name is "IF" or "IIF"){if(count!=3)throw new ArgumentException("InvalidFormula");return r=>args[0](r) is {} m?m!=0?args[1](r):args[2](r):null;}
                    // Returns the first non-null argument, or null if every argument is null.
                    if(name is "COALESCE" or "NZ"){if(count<1||count>16)throw new ArgumentException("InvalidFormula");return r=>args.Select(a=>a(r)).FirstOrDefault(v=>v is not null);}
                    if(name is not ("ABS" or "SQRT" or "ROUND" or "MIN" or "MAX" or "POWER") || count<1||count>2 || ((name is "ABS" or "SQRT") && count!=1) || ((name is "MIN" or "MAX" or "POWER") && count!=2))throw new ArgumentException("InvalidFormula");
                    // For a one-argument ROUND, b is 0, so the value rounds to a whole number;
                    // Math.Round defaults to half-to-even, so ROUND(2.5) gives 2. The digits must
                    // be an integer from 0 to 15.
                    return r=>{double? a=args[0](r),b=count>1?args[1](r):0; if(a is null||b is null)return null; if(name=="ROUND" && (!double.IsFinite(b.Value)||b<0||b>15||b!=Math.Truncate(b.Value)))throw new ArgumentException("InvalidFormula");
                        return name switch{"ABS"=>Math.Abs(a.Value),"SQRT"=>Math.Sqrt(a.Value),"ROUND"=>Math.Round(a.Value,(int)b.Value),"MIN"=>Math.Min(a.Value,b.Value),"MAX"=>Math.Max(a.Value,b.Value),_=>Math.Pow(a.Value,b.Value)};};
                }
            }
            // Unknown or ambiguous names fail while parsing. A null cell becomes 0 when
            // missingZero is set, and null otherwise.
            if(!fields.TryGetValue(name,out string? field)||field.Length==0)throw new ArgumentException("UnknownElement");return r=>r.IsNull(field)?missingZero?0:null:SondeoBatchService.Number(r[field]);
        }
        /// <summary>
        /// Non-finite results such as SQRT(-1), which gives NaN, throw instead of being returned.
        /// </summary>
        public double? Evaluate(DataRow row){double? result=root(row);if(result is not null&&!double.IsFinite(result.Value))throw new ArgumentException("InvalidFormulaResult");return result;}
        public static DataTable Preview(SondeoBatchSnapshot s,string expression,bool missingZero=false)
        {
            SondeoBatchTable samples=s.Get(s.SamplesName)??throw new ArgumentException("MissingTable"); SondeoAnalysisFormula formula=Parse(expression,SondeoBatchService.Elements(s),missingZero);
            // Maps hole id to hole name, or to an empty string when the collar table has no sondeo
            // column.
            var holes=s.Collar.Draft.Rows.Cast<DataRow>().ToDictionary(r=>Convert.ToInt32(r[s.Collar.Column("idsondeo")]),r=>s.Collar.Has("sondeo")?Convert.ToString(r[s.Collar.Column("sondeo")])??"":"");
            DataTable result=new(); result.Columns.Add("Sondeo",typeof(string));result.Columns.Add("Desde",typeof(double));result.Columns.Add("Hasta",typeof(double));result.Columns.Add("Resultado",typeof(double));
            // A sample whose hole id is missing from the collar table gets an empty hole name.
            foreach(DataRow row in samples.Draft.Rows) result.Rows.Add(holes.GetValueOrDefault(Convert.ToInt32(row[samples.Column("idsondeo")]),""),row[samples.Column("desde")],row[samples.Column("hasta")],formula.Evaluate(row)??(object)DBNull.Value);
            return result;
        }
        public static void Apply(SondeoBatchSnapshot s,string column,string expression,bool missingZero=false)
        {
            // The target must be an existing element column.
            SondeoBatchTable samples=s.Get(s.SamplesName)??throw new ArgumentException("MissingTable");if(!SondeoBatchService.Elements(s).Any(e=>e.Column.Equals(column,StringComparison.OrdinalIgnoreCase)))throw new ArgumentException("UnknownElement");
            // Every row is evaluated before any write, so a failure on one row leaves the column
            // untouched. values[i] lines up with Rows[i].
            SondeoAnalysisFormula formula=Parse(expression,SondeoBatchService.Elements(s),missingZero);double?[] values=samples.Draft.Rows.Cast<DataRow>().Select(formula.Evaluate).ToArray();for(int i=0;i<values.Length;i++)samples.Draft.Rows[i][column]=values[i]??(object)DBNull.Value;
        }
        public static SondeoBatchElement CreateElement(SondeoDataSourceContext source,string name,string unit)
        {
            // Trims the name and unit, sets the unit only when the catalog has an unidad column,
            // saves the catalog, and then returns the element labelled "elemento " plus its id.
            using var engine=SondeoInformationService.CreateEngine(source);SondeoCatalogSnapshot elements=SondeoCatalogService.Load(engine,source,SondeoCatalogKind.Elements);DataRow row=elements.Add();row[elements.Name]=name.Trim();if(elements.Draft.Columns.Contains("unidad"))row["unidad"]=unit.Trim();int id=Convert.ToInt32(row[elements.Key]);SondeoCatalogService.Save(engine,source.Deposit.TipoBd,elements);return new(id,name.Trim(),unit.Trim(),"elemento "+id);
        }
    }
}
