/*
 * Reads a table of string cells from an .xlsx workbook or a delimited text file into a
 * BlockImportTable. Read picks the reader by file extension. The workbook path opens the zip,
 * resolves the chosen sheet through the workbook relationships, loads shared strings and date
 * styles, then streams row elements. The text path picks an encoding and a separator, then streams
 * parsed lines through TextRows. Both feed FromRows, which applies the header, blank-row skipping
 * and size caps. ReadTextSample reads a capped prefix and records the file's length and write time
 * so EnsureUnchanged can reject a source that changed afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace GalvaRo.Blocks
{
    public static class BlockImportFile
    {
        /// <summary>
        /// Hard ceiling enforced in FromRows. Passing it throws ImportTooLarge instead of
        /// truncating, alongside a 40,000,000-cell limit.
        /// </summary>
        private const int MaximumRows = 2000000;

        /// <summary>
        /// Sheet names in workbook order. A sheet element without a name attribute yields an empty
        /// string.
        /// </summary>
        public static string[] Worksheets(string path)
        {
            using var zip = System.IO.Compression.ZipFile.OpenRead(path);
            var ns = (System.Xml.Linq.XNamespace)"http://schemas.openxmlformats.org/spreadsheetml/2006/main";
            return Xml(zip, "xl/workbook.xml").Descendants(ns + "sheet")
                .Select(s => (string?)s.Attribute("name") ?? "").ToArray();
        }

        /// <summary>
        /// Any extension other than .xlsx, compared case-insensitively, is read as delimited text.
        /// The sheet is used only for workbooks and the separator only for text; a null separator
        /// is detected from the first non-blank line.
        /// </summary>
        public static BlockImportTable Read(string path, string? sheet = null, char? separator = null,
            bool header = true, CancellationToken token = default)
        {
            token.ThrowIfCancellationRequested();
            return Path.GetExtension(path).Equals(".xlsx", StringComparison.OrdinalIgnoreCase)
                ? Xlsx(path, sheet, header, token)
                : Text(path, separator, header, token);
        }

        /// <summary>
        /// Shared validation and caps for both the workbook and the text readers. Blank rows are skipped;
        /// columns beyond the header count are added only when expandColumns is set.
        /// </summary>
        public static BlockImportTable FromRows(string path, IEnumerable<string[]> source, bool header = true,
            string sheet = "", string[]? sheets = null, char separator = '\0', CancellationToken token = default,
            bool expandColumns = false, int maximumRows = int.MaxValue)
        {
            var rows = new List<string[]>();
            string[]? names = null;
            long cells = 0;
            bool truncated = false;
            foreach (var raw in source)
            {
                token.ThrowIfCancellationRequested();
                if (raw.All(string.IsNullOrWhiteSpace))
                    continue;
                if (names is null)
                {
                    // The first non-blank row either becomes the header or, without a header, sets
                    // the width for synthetic names and is still kept as data. For example, 3
                    // cells give field_1, field_2, field_3.
                    names = header ? raw : Enumerable.Range(1, raw.Length).Select(i => $"field_{i}").ToArray();
                    if (header)
                        continue;
                }

                // With a cap given, the cap is lowered so rows times columns stays near
                // 10,000,000. For example, a cap of 25000 with 500 columns becomes min(25000,
                // 10000000/500) = 20000. It is recomputed per row because names can widen, and it
                // never rises again.
                if (maximumRows != int.MaxValue)
                    maximumRows = Math.Min(maximumRows, Math.Max(1, 10000000 / Math.Max(1, names.Length)));
                // Stops reading at the cap, so a lazy source is not drained and the table is
                // marked truncated rather than failing.
                if (rows.Count >= maximumRows) { truncated = true; break; }
                // Rows shorter than the header are kept as they are, not padded. Only longer rows
                // need handling here.
                if (raw.Length > names.Length)
                {
                    if (!expandColumns)
                        throw new ArgumentException("ExtraColumns: " + (rows.Count + 2));
                    int oldLength = names.Length;
                    // New columns get positional names. A 2-column header meeting a 4-cell row
                    // gains field_3 and field_4.
                    Array.Resize(ref names, raw.Length);
                    for (int c = oldLength; c < names.Length; c++)
                        names[c] = $"field_{c + 1}";
                }

                rows.Add(raw);
                cells += raw.Length;
                // Checked after the row is added, so exceeding either limit aborts the whole
                // import.
                if (rows.Count > MaximumRows || cells > 40000000)
                    throw new ArgumentException("ImportTooLarge");
            }

            // A file holding only a header row, or only blank rows, counts as empty.
            if (names is null || rows.Count == 0)
                throw new ArgumentException("EmptyFile");
            return new BlockImportTable
            {
                Source = path,
                Headers = BlockImportTable.UniqueHeaders(names),
                Rows = rows,
                Sheet = sheet,
                Sheets = sheets ?? Array.Empty<string>(),
                Separator = separator,
                HasHeader = header,
                IsTruncated = truncated
            };
        }

        /// <summary>
        /// Counts each candidate outside double-quoted spans, with every quote toggling the state.
        /// For example, a;b,c;d gives ';' 2 and ',' 1, so ';' wins. When no candidate occurs, a
        /// space is returned, which TextRows treats as whitespace splitting.
        /// </summary>
        public static char DetectSeparator(string text)
        {
            var counts = new Dictionary<char, int> { [','] = 0, [';'] = 0, ['\t'] = 0, ['|'] = 0 };
            bool quoted = false;
            foreach (char c in text)
            {
                if (c == '"') quoted = !quoted;
                else if (!quoted && counts.ContainsKey(c)) counts[c]++;
            }
            return counts.Values.Max() == 0 ? ' ' : counts.OrderByDescending(v => v.Value).First().Key;
        }

        /// <summary>
        /// Tries strict UTF-8, which throws on invalid bytes, and falls back to code page 1252 on a
        /// decode failure. Registering the code-pages provider is what makes 1252 available. A byte
        /// order mark can still steer the reader.
        /// </summary>
        private static Encoding TextEncoding(string path, CancellationToken token, bool sample = false)
        {
            Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
            System.Text.Encoding encoding = new UTF8Encoding(false, true);
            try
            {
                using var reader = new StreamReader(path, encoding, true);
                char[] buffer = new char[32768];
                // A full read decodes the whole file once just to validate it, before the rows are
                // parsed in a second pass. A sample checks only the first 32768 characters.
                while (reader.Read(buffer) > 0)
                {
                    token.ThrowIfCancellationRequested();
                    if (sample) break;
                }
                // A sample has not seen the whole file, so later invalid bytes are replaced
                // rather than raised while the rows are read.
                if (sample)
                    encoding = new UTF8Encoding(false, false);
            }
            catch (DecoderFallbackException)
            {
                encoding = Encoding.GetEncoding(1252);
            }
            return encoding;
        }

        /// <summary>
        /// Lazily reads delimited rows. The file is opened when enumeration starts and closed when the
        /// enumerator is disposed.
        /// </summary>
        public static IEnumerable<string[]> TextRows(string path, char separator, bool header,
            CancellationToken token = default, bool sample = false)
        {
            using var reader = new StreamReader(path, TextEncoding(path, token, sample), true);
            using var parser = new Microsoft.VisualBasic.FileIO.TextFieldParser(reader)
            {
                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                HasFieldsEnclosedInQuotes = true,
                TrimWhiteSpace = false
            };
            // A space separator means split on both spaces and tabs.
            parser.SetDelimiters(separator == ' ' ? new[] { " ", "\t" } : new[] { separator.ToString() });
            bool headerPending = true;
            while (!parser.EndOfData)
            {
                token.ThrowIfCancellationRequested();
                // A null result becomes an empty array, which the blank check below then skips.
                var fields = parser.ReadFields() ?? Array.Empty<string?>();
                if (separator == ' ')
                    fields = fields.Where(s => s!.Length > 0).ToArray();
                if (fields.All(string.IsNullOrWhiteSpace))
                    continue;
                // Only the first non-blank row can be the header. Text passes false here because
                // FromRows handles the header itself.
                if (headerPending)
                {
                    headerPending = false;
                    if (header)
                        continue;
                }

                yield return fields!;
            }
        }

        public static BlockImportTable ReadTextSample(string path, char? separator = null, bool header = true,
            CancellationToken token = default, int maximumRows = 25000)
        {
            // Any cap below 1 is rejected up front. Zero would otherwise truncate before the first
            // row and surface as EmptyFile.
            if (maximumRows < 1)
                throw new ArgumentOutOfRangeException(nameof(maximumRows));
            var info = new FileInfo(path);
            // Length and write time are taken before reading, so the check after reading catches a
            // file rewritten during the read.
            long beforeLength = info.Length;
            DateTime beforeWrite = info.LastWriteTimeUtc;
            // A cap of int.MaxValue here makes Text treat the call as a full read, not a sample.
            var table = Text(path, separator, header, token, maximumRows);
            table.IsTextSample = true;
            table.FileLength = beforeLength;
            table.FileWriteUtc = beforeWrite;
            EnsureUnchanged(table);
            return table;
        }

        /// <summary>
        /// Does nothing for tables from full reads. For samples, a deleted file or any change in
        /// length or last write time throws SourceChanged.
        /// </summary>
        public static void EnsureUnchanged(BlockImportTable table)
        {
            if (!table.IsTextSample)
                return;
            var info = new FileInfo(table.Source);
            if (!info.Exists || info.Length != table.FileLength || info.LastWriteTimeUtc != table.FileWriteUtc)
                throw new ArgumentException("SourceChanged");
        }

        private static BlockImportTable Text(string path, char? delimiter, bool header, CancellationToken token,
            int maximumRows = int.MaxValue)
        {
            // Sample mode follows from whether a cap was given, so the encoding choice matches the
            // one TextRows makes below.
            var encoding = TextEncoding(path, token, maximumRows != int.MaxValue);
            using var reader = new StreamReader(path, encoding, true);
            string? first;
            // Only the first non-blank line is used to detect the separator, so a file whose
            // header differs from its body is split by the header's separator.
            do first = reader.ReadLine();
            while (first is not null && string.IsNullOrWhiteSpace(first));
            if (first is null)
                throw new ArgumentException("EmptyFile");
            char separator = delimiter ?? DetectSeparator(first);
            // FromRows enumerates All fully before returning, so the rows are parsed while this
            // method is still running.
            return FromRows(path, All(), header, separator: separator, token: token, maximumRows: maximumRows);

            IEnumerable<string[]> All()
            {
                foreach (var row in TextRows(path, separator, false, token, maximumRows != int.MaxValue))
                    yield return row;
            }
        }

        /// <summary>
        /// Loads a whole zip entry into memory with DTDs prohibited and a 200,000,000-character
        /// cap. A missing entry throws InvalidWorkbook with the entry path.
        /// </summary>
        private static System.Xml.Linq.XDocument Xml(System.IO.Compression.ZipArchive zip, string path)
        {
            using System.IO.Stream stream = (zip.GetEntry(path)
                ?? throw new ArgumentException("InvalidWorkbook: " + path)).Open();
            using System.Xml.XmlReader reader = System.Xml.XmlReader.Create(stream,
                                                                            new System.Xml.XmlReaderSettings
                                                                            {
                                                                                DtdProcessing = System.Xml.
                                                                                    DtdProcessing.Prohibit,
                                                                                MaxCharactersInDocument = 200000000
                                                                            });
            return System.Xml.Linq.XDocument.Load(reader);
        }

        private static BlockImportTable Xlsx(string path, string? requested, bool header, CancellationToken token)
        {
            using var zip = System.IO.Compression.ZipFile.OpenRead(path);
            var ns =
                (System.Xml.Linq.XNamespace)"http://schemas.openxmlformats.org/spreadsheetml/2006/main";
            var relNs = (System.Xml.Linq.XNamespace)
                "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
            var workbook = Xml(zip, "xl/workbook.xml");
            var sheets = workbook.Descendants(ns + "sheet").ToArray();
            var names = sheets.Select(s => (string?)s.Attribute("name") ?? "").ToArray();
            // A blank request selects the first sheet. Otherwise the name must match exactly and
            // case-sensitively. The upper-bound test also catches index 0 in a workbook with no
            // sheets.
            int selected = string.IsNullOrWhiteSpace(requested) ? 0 : Array.IndexOf(names, requested);
            if (selected < 0 || selected >= sheets.Length)
                throw new ArgumentException("MissingSheet");
            string id = (string?)sheets[selected].Attribute(relNs + "id") ?? "";
            // Single requires exactly one relationship with the sheet's id and throws otherwise.
            var rel = Xml(zip, "xl/_rels/workbook.xml.rels").Root!.Elements().Single(e =>
                   (string?)e.Attribute("Id") == id);
            if ((string?)rel.Attribute("TargetMode") == "External")
                throw new ArgumentException("InvalidWorkbook");
            string target = (string?)rel.Attribute("Target") ?? "";
            // Targets are resolved against xl/workbook.xml. For example, worksheets/sheet1.xml and
            // /xl/worksheets/sheet1.xml both become xl/worksheets/sheet1.xml, and percent-escapes
            // are decoded.
            var uri = new Uri(new Uri("http://workbook/xl/workbook.xml"), target);
            string sheetPath = Uri.UnescapeDataString(uri.AbsolutePath.TrimStart('/'));

            var shared = new List<string>();
            if (zip.GetEntry("xl/sharedStrings.xml") is not null)
            {
                foreach (var item in Xml(zip, "xl/sharedStrings.xml").Descendants(ns + "si"))
                {
                    token.ThrowIfCancellationRequested();
                    // Shared strings are indexed by position. All text runs in an item are joined,
                    // so rich-text items read as plain text.
                    shared.Add(string.Concat(item.Descendants(ns + "t").Select(t => t.Value)));
                }
            }

            // Holds indexes into cellXfs, which cells reference through their s attribute.
            var dateStyles = new HashSet<int>();
            if (zip.GetEntry("xl/styles.xml") is not null)
            {
                var styles = Xml(zip, "xl/styles.xml");
                var customFormats = styles.Descendants(ns + "numFmt").ToDictionary(e => (int)e.Attribute("numFmtId")!,
                                                                                   e => (string?)e.Attribute("formatCode")
                                                                                       ?? "");
                var xfs = styles.Root?.Element(ns + "cellXfs")?.Elements(ns + "xf").ToArray()
                    ?? Array.Empty<System.Xml.Linq.XElement>();
                for (int i = 0; i < xfs.Length; i++)
                {
                    int formatId = (int?)xfs[i].Attribute("numFmtId") ?? 0;
                    // Built-in format ids 14–22 and 45–47 are date and time formats. A custom
                    // format counts as a date when y, d or h remains after quoted literals,
                    // backslash-escaped characters and bracketed sections other than elapsed time
                    // ([h], [mm], [ss]) are removed. So 0.00"d" and [Red]0.00 stay numeric.
                    if ((formatId >= 14 && formatId <= 22) || formatId is 45  or  46  or  47
                        || customFormats.TryGetValue(formatId, out string? format)
                        && System.Text.RegularExpressions.Regex.IsMatch(
                            System.Text.RegularExpressions.Regex.Replace(format,
                                "\"[^\"]*\"|\\\\.|\\[(?![hHmMsS]+\\])[^\\]]*\\]", ""),
                            "[ydh]", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        dateStyles.Add(i);
                }
            }

            // In the 1904 system, serials are shifted by 1462 days before conversion.
            bool date1904 = (bool?)workbook.Root?.Element(ns + "workbookPr")?.Attribute("date1904") == true;
            // Runs lazily inside the zip's using scope. It works only because FromRows consumes it
            // before Xlsx returns; a deferred enumeration would read a disposed archive.
            IEnumerable<string[]> Sheet()
            {
                using var stream = (zip.GetEntry(sheetPath) ?? throw new ArgumentException("InvalidWorkbook")).Open();
                using var reader = System.Xml.XmlReader.Create(stream, new System.Xml.XmlReaderSettings
                {
                    DtdProcessing = System.Xml.DtdProcessing.Prohibit,
                    MaxCharactersInDocument = 1000000000
                });
                // The sheet is streamed with a much larger character cap, and one row element at a
                // time is materialised. Row numbers are ignored, so missing rows between rows
                // simply collapse.
                while (reader.Read())
                {
                    if (reader.NodeType != System.Xml.XmlNodeType.Element || reader.LocalName != "row")
                        continue;
                    token.ThrowIfCancellationRequested();
                    using var subtree = reader.ReadSubtree();
                    var row = System.Xml.Linq.XElement.Load(subtree);
                    var cells = new SortedDictionary<int, string>();
                    int fallback = 0;
                    foreach (var c in row.Elements(ns + "c"))
                    {
                        string reference = (string?)c.Attribute("r") ?? "";
                        int col = 0;
                        // Letters of the reference form a base-26 column, e.g. AB12 gives 1*26+2 =
                        // 28 and index 27. A cell without a reference takes the column after the
                        // previous cell, starting at 0.
                        foreach (char ch in reference.TakeWhile(char.IsLetter))
                            col = col * 26 + char.ToUpperInvariant(ch) - 'A' + 1;
                        col = col == 0 ? fallback : col - 1;
                        fallback = col + 1;
                        // 16384 columns is the spreadsheet column limit; larger indexes are
                        // rejected.
                        if (col >= 16384) throw new ArgumentException("InvalidWorkbook");
                        string type = (string?)c.Attribute("t") ?? "";
                        string value = c.Element(ns + "v")?.Value ?? "";
                        if (type == "s")
                        {
                            if (!int.TryParse(value, out int index) || index < 0 || index >= shared.Count)
                                throw new ArgumentException("InvalidWorkbook");
                            value = shared[index];
                        }
                        else if (type == "inlineStr")
                            value = string.Concat(c.Descendants(ns + "t").Select(t => t.Value));
                        else if (type == "b")
                            value = value == "1" ? "true" : "false";
                        else if (type == "e")
                            throw new ArgumentException("ExcelCellError: " + reference + " " + value);
                        else if (dateStyles.Contains((int?)c.Attribute("s") ?? 0)
                            && double.TryParse(value, System.Globalization.NumberStyles.Float,
                                               System.Globalization.CultureInfo.InvariantCulture, out double serial))
                            value = DateTime.FromOADate(serial + (date1904 ? 1462 : 0)).ToString("O",
                                System.Globalization.CultureInfo.InvariantCulture);
                        // A formula must carry a cached value. Only a str-typed formula may cache
                        // an empty string.
                        if (c.Element(ns + "f") is not null
                            && (c.Element(ns + "v") is null || value.Length == 0 && type != "str"))
                            throw new ArgumentException("UncachedFormula: " + reference);
                        // Empty cells are left out of the row.
                        if (value.Length > 0)
                            cells[col] = value;
                    }

                    if (cells.Count == 0)
                        continue;
                    // The array is sized to the highest used column, with gaps filled by empty
                    // strings. Cells at B and D give ["", b, "", d].
                    var output = new string[cells.Keys.Max() + 1];
                    Array.Fill(output, "");
                    foreach (var pair in cells)
                        output[pair.Key] = pair.Value;
                    yield return output;
                }
            }

            // Workbook rows may widen the header, and no sample cap is passed, so only the hard
            // row and cell limits apply.
            return FromRows(path, Sheet(), header, names[selected], names, token: token, expandColumns: true);
        }
    }
}
