/*
 * Serializes a group object and its items as a single JSON object, either to a string (Write, with
 * Read for the reverse) or streamed as text into an XmlWriter (WriteXml), all using the shared
 * options from SondeoSnapshotCodec.Options(). WriteXml sends Utf8JsonWriter output through a
 * private write-only Stream that decodes the UTF-8 bytes into chars and passes them to
 * XmlWriter.WriteChars. The array name in WriteXml comes from the caller, while Write names it
 * Items.
 */
namespace GarmeRen;

using System.Text;
using System.Text.Json;
using System.Xml;

public sealed class EntityNodeSnapshot<TGroup, TItem>
    where TGroup : new()
{
    public TGroup Group { get; set; } = new();
    public List<TItem> Items { get; set; } = new();
}

public static class EntityNodeSnapshotCodec
{
    public static void WriteXml<TGroup, TItem>(XmlWriter xml, TGroup group, IEnumerable<TItem> items, string itemProperty, CancellationToken cancellation)
    {
        var options = SondeoSnapshotCodec.Options();
        // The stream is declared before the JSON writer, so the writer is disposed first and the
        // stream's Dispose then receives every byte before it flushes the decoder.
        using var bytes = new XmlUtf8TextStream(xml);
        using var writer = new Utf8JsonWriter(bytes);
        writer.WriteStartObject();
        writer.WritePropertyName("Group");
        JsonSerializer.Serialize(writer, group, options);
        writer.WriteStartArray(itemProperty);
        var written = 0;
        foreach (var item in items)
        {
            cancellation.ThrowIfCancellationRequested();
            JsonSerializer.Serialize(writer, item, options);
            // Flushing every 256 items moves buffered JSON bytes into the XmlWriter in batches, at
            // items 256, 512 and so on, instead of holding the whole array until the final Flush.
            if (++written % 256 == 0) writer.Flush();
        }
        writer.WriteEndArray();
        writer.WriteEndObject();
        writer.Flush();
    }

    public static string Write<TGroup, TItem>(TGroup group, IEnumerable<TItem> items) where TGroup : new()
    {
        return JsonSerializer.Serialize(new EntityNodeSnapshot<TGroup, TItem>
        {
            Group = group,
            Items = items.ToList(),
        }, SondeoSnapshotCodec.Options());
    }

    public static EntityNodeSnapshot<TGroup, TItem> Read<TGroup, TItem>(string text) where TGroup : new()
    {
        return JsonSerializer.Deserialize<EntityNodeSnapshot<TGroup, TItem>>(text, SondeoSnapshotCodec.Options())
               ?? throw new JsonException("Invalid entity node snapshot.");
    }

    /// <summary>
    /// Write-only adapter: Utf8JsonWriter produces bytes and XmlWriter takes chars, so a stateful
    /// UTF-8 decoder sits between them. All read, seek and length members throw.
    /// </summary>
    private sealed class XmlUtf8TextStream(XmlWriter xml) : Stream
    {
        private XmlWriter target = xml;
        private readonly Decoder decoder = Encoding.UTF8.GetDecoder();
        private readonly char[] chars = new char[8192];

        public override bool CanRead => false;
        public override bool CanSeek => false;
        public override bool CanWrite => true;
        public override long Length => throw new NotSupportedException();
        public override long Position
        {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }

        /// <summary>
        /// No buffering happens here, because each Write hands its decoded chars straight to the
        /// XmlWriter.
        /// </summary>
        public override void Flush() { }

        public override void Write(byte[] buffer, int offset, int count)
        {
            while (count > 0)
            {
                // With flush false, the decoder keeps a multi-byte character that is split across
                // calls until its remaining bytes arrive. The 8192-char buffer can limit how much
                // one call converts, so the loop repeats until every byte has been consumed.
                decoder.Convert(buffer, offset, count, chars, 0, chars.Length, false, out var used, out var produced, out _);
                target.WriteChars(chars, 0, produced);
                offset += used;
                count -= used;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // A final convert with flush true emits anything the decoder still holds from a
                // trailing partial sequence.
                var produced = decoder.GetChars([], 0, 0, chars, 0, true);
                if (produced > 0) target.WriteChars(chars, 0, produced);
            }
            base.Dispose(disposing);
        }

        public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
    }
}
