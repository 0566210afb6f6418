' Holds one named pit-optimisation configuration that is stored as JSON. It has eight keyed
' parameters, a text price list, the output field name and a task count. The shared members find
' or create the template library file, filling it from the legacy XML templates the first time it
' is needed, and write files by replacing them with a finished temporary file. Validate checks a
' configuration against the block model's numeric fields. It relies on Parameter, Defaults and
' PriceValues, so a template only passes if its parameters, field names and prices can all be read
' back.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports RMFreeCore.Common
Imports GarmeRen

''' <summary>
''' Persisted, named pit-optimisation configuration (grade, weight, factor, recovery,
''' waste/ore/plant costs, angle, prices, output field).
''' </summary>
Public Class PitConfiguration
    ''' <summary>Schema version of a single configuration.</summary>
    Public Property Version As Integer = 1
    ''' <summary>Parameters identified by invariant key, exactly one per Defaults entry.</summary>
    Public Property Parameters As List(Of PitParameter) = Defaults()
    ''' <summary>
    ''' Single throws when the key is missing or appears more than once, so callers depend on
    ''' Parameters holding each default key exactly once, which Validate enforces.
    ''' </summary>
    Public Function Parameter(key As String) As PitParameter
        Return Parameters.Single(Function(p) p.Key = key)
    End Function
    ''' <summary>Ore prices separated by semicolons or line breaks.</summary>
    Public Property Prices As String = "100; 90; 80; 70; 60; 50"
    ''' <summary>Market price.</summary>
    Public Property MarketPrice As Double = 80
    ''' <summary>Name of the field that stores the computed pit values.</summary>
    Public Property Output As String = "PIT_OPT"
    ''' <summary>Whether the output field is created.</summary>
    Public Property CreateField As Boolean = True
    ''' <summary>Waste cost is not given per ton.</summary>
    Public Property WastePerVolume As Boolean
    ''' <summary>Ore cost is not given per ton.</summary>
    Public Property OrePerVolume As Boolean
    ''' <summary>Parallel tasks (0, 1 or 4).</summary>
    Public Property Workers As Integer

    ''' <summary>
    ''' Builds a new list on every call, so each configuration owns its own parameter objects;
    ''' Validate also uses this list as the reference set of keys and its count.
    ''' </summary>
    Public Shared Function Defaults() As List(Of PitParameter)
        Return New List(Of PitParameter) From {
            New PitParameter With {.Key = "Grade", .Name = PitText.T("Grade"), .Value = 0},
            New PitParameter With {.Key = "Weight", .Name = PitText.T("Weight"), .Value = 1},
            New PitParameter With {.Key = "Factor", .Name = PitText.T("Factor"), .Value = 1},
            New PitParameter With {.Key = "Recovery", .Name = PitText.T("Recovery"), .Value = 100},
            New PitParameter With {.Key = "Waste", .Name = PitText.T("Waste"), .Value = 1},
            New PitParameter With {.Key = "Ore", .Name = PitText.T("Ore"), .Value = 1},
            New PitParameter With {.Key = "Plant", .Name = PitText.T("Plant"), .Value = 1},
            New PitParameter With {.Key = "Angle", .Name = PitText.T("Angle"), .Value = 45}}
    End Function

    ''' <summary>Directory that holds the saved pit templates.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return RecMinUserStorage.Default.PitDirectory
        End Get
    End Property

    ''' <summary>Path of the template library; created from the legacy templates when missing.</summary>
    Public Shared Function TemplateFile(
            Optional storage As RecMinUserStorage = Nothing) As String
        ' A null storage argument falls back to the default user storage.
        storage = If(storage, RecMinUserStorage.Default)
        Dim path = System.IO.Path.Combine(storage.PitDirectory, "Templates.json")
        If Not File.Exists(path) Then
            ' Names are matched case-insensitively, so two templates whose names differ only in
            ' case share one entry.
            Dim templates As New Dictionary(Of String, PitConfiguration)(StringComparer.OrdinalIgnoreCase)
            Dim legacy = storage.LegacyTemplate("conos_plantillas.xml")
            If legacy IsNot Nothing Then
                ' Only these four exception types are caught and reported through Warn; if one is
                ' caught, templates keeps its empty value and an empty library is written. Any
                ' other exception propagates and no file is created.
                Try
                    templates = ImportLegacy(legacy)
                Catch ex As Exception When TypeOf ex Is IOException OrElse
                                           TypeOf ex Is Xml.XmlException OrElse
                                           TypeOf ex Is FormatException OrElse
                                           TypeOf ex Is ArgumentException
                    storage.Warn(legacy, ex)
                End Try
            End If
            RecMinUserStorage.CreateIfMissing(
                path, Sub(temp) File.WriteAllText(temp, JsonSerializer.Serialize(templates)))
        End If
        Return path
    End Function
    ''' <summary>Writes the value once to a complete temporary file, then renames it over path.</summary>
    Public Shared Sub WriteAtomic(path As String, value As Object)
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
        ' A unique name in the same directory as the target, so concurrent writers never share a
        ' temporary file.
        Dim temp = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.WriteAllText(temp, JsonSerializer.Serialize(value,
                New JsonSerializerOptions With {.WriteIndented = True}))
            ' The target is only touched after the whole text has been written, so a failed
            ' serialisation or write leaves the existing file as it was.
            FileMove(temp, path, True)
        Finally
            ' Deletes a temporary file left behind when the write or the move failed; after a
            ' successful move it no longer exists.
            If File.Exists(temp) Then File.Delete(temp)
        End Try
    End Sub
    ''' <summary>Imports the legacy XML templates into the JSON template library.</summary>
    Public Shared Function ImportLegacy(path As String) _
            As Dictionary(Of String, PitConfiguration)
        Dim result As New Dictionary(Of String, PitConfiguration)(StringComparer.OrdinalIgnoreCase)
        For Each item In XDocument.Load(path).Root.Elements("Plantilla")
            ' A missing element reads as an empty string, which the callers treat as not given.
            Dim text = Function(key As String) If(item.Element(key)?.Value, "")
            ' Empty text keeps the fallback; otherwise a comma becomes a point before the
            ' invariant parse, so "12,5" gives 12.5. Bad text throws a FormatException, which
            ' TemplateFile catches.
            Dim amount = Function(key As String, fallback As Double) _
                If(text(key) = "", fallback,
                Double.Parse(text(key).Replace(",", "."), CultureInfo.InvariantCulture))
            Dim t As New PitConfiguration()
            ' Only these five parameters take a value from the XML; Weight and Factor keep their
            ' defaults, and Grade only gets a field.
            For Each mapping In New (String, String)() {
                ("Waste", "coste_mina_waste"), ("Ore", "coste_mina_ore"), ("Plant", "coste_planta"),
                ("Recovery", "coste_recuperacion"), ("Angle", "angulo")}
                With t.Parameter(mapping.Item1)
                    .Value = amount(mapping.Item2 & "_valor", .Value)
                    ' The field name is taken only when the matching "_camposino" element reads
                    ' "False" in any letter case; otherwise the parameter stays unbound.
                    If String.Equals(text(mapping.Item2 & "_camposino"), "False", StringComparison.OrdinalIgnoreCase) Then .Field = text(mapping.Item2 & "_campo")
                End With
            Next
            t.Parameter("Grade").Field = text("campo_ley")
            ' Per-volume is set only when the flag text equals "False"; a missing element leaves
            ' the cost per ton.
            t.WastePerVolume = String.Equals(text("coste_mina_waste_pertonsino"), "False", StringComparison.OrdinalIgnoreCase)
            t.OrePerVolume = String.Equals(text("coste_mina_ore_pertonsino"), "False", StringComparison.OrdinalIgnoreCase)
            ' Each child of valores_ley is converted to current-culture text and joined with "; ".
            ' A missing element gives an empty list, which PriceValues later rejects.
            t.Prices = String.Join("; ",
                If(item.Element("valores_ley")?.Elements().Select(Function(e) numberFromText(e.Value)),
                   Enumerable.Empty(Of String)()))
            ' An empty or missing element keeps the default output name.
            If text("campo_guardar") <> "" Then t.Output = text("campo_guardar")
            Dim name = text("nombre")
            ' Entries without a name are dropped, and a later duplicate name replaces the earlier
            ' one.
            If name <> "" Then result(name) = t
        Next
        Return result
    End Function
    Private Shared Function numberFromText(text As String) As String
        ' Converts legacy text into the current culture's format so it reads like a typed price;
        ' "2,5" parses as 2.5 and is written back as "2,5" under a comma-decimal culture.
        ' ParseNumber later accepts either separator.
        Return Double.Parse(text.Replace(",", "."), CultureInfo.InvariantCulture).ToString("G", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>The price list as numbers, highest first.</summary>
    Public Function PriceValues() As Single()
        ' Splits on semicolons and line breaks and ignores empty pieces, then parses and sorts
        ' descending; "50; 100" with a line break and "80" gives 100, 80, 50.
        Dim result = Prices.Split({";", vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries) _
                           .Select(Function(s) CSng(ParseNumber(s.Trim()))) _
                           .OrderByDescending(Function(p) p).ToArray()
        ' Duplicates are checked after conversion to Single, so two texts that round to the same
        ' Single are rejected. A Double too large for Single becomes infinite and fails IsFinite.
        If result.Length = 0 OrElse result.Length > 1000 OrElse result.Distinct().Count() <> result.Length OrElse result.Any(Function(p) Not IsFinite(p) OrElse p <= 0) Then _
            Throw New ArgumentException(PitText.T("PriceRange"))
        Return result
    End Function
    ''' <summary>Parses a textbox number (invariant culture, comma or point accepted).</summary>
    Public Shared Function ParseNumber(text As String) As Double
        Dim number As Double
        ' Replacing commas with points means "1,5" parses as 1.5. "1.000,5" becomes "1.000.5" and
        ' fails, because grouping separators are not allowed.
        If text IsNot Nothing AndAlso
           Double.TryParse(text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, number) AndAlso
           IsFinite(number) Then Return number
        Throw New FormatException(PitText.T("ValidNumber"))
    End Function
    ''' <summary>Suggested market price: median of the current ore-price set.</summary>
    Public Function AutomaticMarketPrice() As Single
        Dim prices = PriceValues()
        ' The index is Length \ 2 in the descending array, so the six default prices 100 to 50
        ' give index 3, which is 70. An even count picks the lower of the two middle values.
        Return prices(prices.Length \ 2)
    End Function
    ''' <summary>Builds a semicolon separated list from minimum, increment and number of prices (highest first).</summary>
    Public Shared Function GeneratePrices(minimum As Decimal,
                                           increment As Decimal, count As Integer) As String
        If minimum <= 0 OrElse increment <= 0 OrElse count < 1 OrElse count > 1000 _
            Then Throw New ArgumentException(PitText.T("GeneratorRange"))
        Dim values As New List(Of Decimal)(count)
        Try
            ' Decimal arithmetic throws OverflowException near Decimal's limit, and that is
            ' reported as an ArgumentException.
            For i = 0 To count - 1
                values.Add(minimum + increment * i)
            Next
        Catch ex As OverflowException
            Throw New ArgumentException(PitText.T("PricesTooLarge"), ex)
        End Try
        ' Reversed so the highest comes first: minimum 50, increment 10 and count 3 give "70; 60;
        ' 50".
        Dim prices = String.Join("; ",
            values.AsEnumerable().Reverse().Select(Function(v) v.ToString("G", CultureInfo.CurrentCulture)))
        Dim template As New PitConfiguration With {.Prices = prices}
        ' PriceValues can reject values that are distinct as Decimal: minimum 16777216, increment
        ' 1 and count 2 give two values that are the same Single, so the duplicate check throws.
        template.PriceValues()   ' validates how the result will be read back
        Return prices
    End Function

    ''' <summary>Ensures a configuration can run and has safe fields.</summary>
    Public Sub Validate(fields As IEnumerable(Of BlockFieldDef))
        ' The parameter count must match Defaults exactly; the loop below then rules out missing
        ' or repeated keys.
        If Version <> 1 OrElse Parameters Is Nothing OrElse Parameters.Count <> Defaults().Count Then _
            Throw New ArgumentException(PitText.T("IncompatibleTemplate"))
        For Each expected In Defaults()
            If Parameters.Where(Function(p) p.Key = expected.Key).Count() <> 1 Then _
                Throw New ArgumentException(PitText.T("IncompleteTemplate"))
        Next
        ' Only fields that PitModelData.Numeric accepts can be bound, and names compare
        ' case-insensitively.
        Dim numericFields = fields.Where(AddressOf PitModelData.Numeric).Select(Function(f) f.Name) _
                                  .ToHashSet(StringComparer.OrdinalIgnoreCase)
        For Each value In Parameters
            ' Every value must be finite and non-negative, even when a field is bound to the
            ' parameter.
            If Not IsFinite(value.Value) OrElse value.Value < 0 Then _
                Throw New ArgumentException(PitText.T("InvalidValue") & value.DisplayName)
            If value.Field <> "" AndAlso Not numericFields.Contains(value.Field) _
                Then Throw New ArgumentException(PitText.T("MissingTemplateField") & value.Field)
        Next
        ' Grade and weight must always come from block fields, never from constants alone.
        If Parameter("Grade").Field = "" OrElse Parameter("Weight").Field = "" Then _
            Throw New ArgumentException(PitText.T("SelectGradeWeight"))
        ' Recovery is capped at 100, Factor at 1, and Angle must lie strictly between 0 and 90.
        If Parameter("Recovery").Value > 100 OrElse Parameter("Factor").Value > 1 OrElse
            Parameter("Angle").Value <= 0 OrElse Parameter("Angle").Value >= 90 _
            Then Throw New ArgumentException(PitText.T("CheckRanges"))
        If Not {0, 1, 4}.Contains(Workers) Then Throw New ArgumentException(PitText.T("InvalidTasks"))
        Dim reserved As String() = {"id", "id1", "idx", "idy", "idz"}
        ' A letter followed by up to 62 letters, digits or underscores, so 1 to 63 characters; the
        ' reserved names are rejected in any case.
        If Not Regex.IsMatch(Output, "^[A-Za-z][A-Za-z0-9_]{0,62}$") OrElse
           reserved.Contains(Output, StringComparer.OrdinalIgnoreCase) _
           Then Throw New ArgumentException(PitText.T("InvalidField"))
        ' The output may not overwrite any field the parameters read from.
        If Parameters.Any(Function(p) String.Equals(p.Field, Output, StringComparison.OrdinalIgnoreCase)) Then _
            Throw New ArgumentException(PitText.T("OutputUsed"))
        ' Price problems are checked last, and the ArgumentException from PriceValues propagates
        ' to the caller.
        PriceValues()
    End Sub
End Class

''' <summary>
''' Key is the invariant identifier used in lookups; Name keeps the text translated when the
''' parameter was built. An empty Field means no block field is bound, and Validate then checks only
''' Value.
''' </summary>
Public Class PitParameter
    Public Property Key As String
    Public Property Name As String
    Public Property Field As String = ""
    Public Property Value As Double
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property DisplayName() As String
        Get
            ' Translated from Key on each read and left out of JSON, so it follows the current
            ' language.
            Return PitText.T(Key)
        End Get
    End Property
End Class

''' <summary>
''' Adds no members, so all of its behaviour comes from the base provider.
''' </summary>
Public Class PersistentSettingsProvider
    Inherits RMFreeCore.Configuration.PersistentSettingsProvider
End Class
