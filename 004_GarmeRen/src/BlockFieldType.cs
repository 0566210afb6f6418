namespace GarmeRen;

// One member per kind of block field value. The numeric kinds come first: 007 SondeoAssayImport tests
// "numeric" as a value at most that of its Number (here Double). Callers that use other spellings are pointed at
// these members: Int/Int32/Int64/IntType/IntegerType/Entero/Entero64 -> Integer; Float/SingleType -> Single;
// Doble/DoubleType/Real/Number/Numeric/Numerico/Decimal -> Double; Bool/Booleano/BooleanType -> Boolean;
// DateTime/DateType/Fecha -> Date; Text/Texto/StringType -> String; Auto/Blank -> Unknown.
public enum BlockFieldType
{
    Integer = 0,
    Single = 1,
    Double = 2,
    Boolean = 3,
    Date = 4,
    String = 5,
    /// <summary>Text holding an HTML colour (#RRGGBB).</summary>
    Html = 6,
    /// <summary>Type not set or not yet inferred.</summary>
    Unknown = 7,
}
