/*
 * Stores text notes in one list, with NoteGroup ranges (StartIndex, Count) marking each group's
 * notes. NotesManager adds groups and notes and reads a group's notes back. NoteGroupCollection
 * exposes the groups to the tree. Unlike the point and line managers, adding a note fills in
 * defaults and only accepts an append that keeps the group contiguous.
 */
namespace GarmeRen;

using System.Drawing;

public struct NoteEntity
{
    public Point3D Position { get; set; }
    public int GroupIndex { get; set; }
    public string Text { get; set; }
    public string FontFamily { get; set; }
    public double FontSize { get; set; }
    public bool Bold { get; set; }
    public bool Italic { get; set; }
    public int ColorArgb { get; set; }
    public NoteOutline Outline { get; set; }
    public int BackgroundArgb { get; set; }
}

public sealed class NoteGroup : IEntityGroup
{
    public bool Active { get; set; } = true;
    public bool Visible { get; set; } = true;
    public string Name { get; set; } = string.Empty;
    public int ColorArgb { get; set; } = Color.Black.ToArgb();
    public bool UseGroupColor { get; set; } = true;

    public int StartIndex { get; set; }
    public int Count { get; set; }
    public bool Deleted { get; set; }
}

public sealed class NoteGroupCollection(NotesManager manager) : IEntityGroupCollection
{
    public IList<IEntityGroup> Groups => manager.Groups.Cast<IEntityGroup>().ToList();
}

public sealed class NotesManager
{
    public List<NoteGroup> Groups { get; set; } = [];
    public List<NoteEntity> Notes { get; set; } = [];

    public int AddGroup(string name)
    {
        // A new group starts empty at the current end of Notes.
        Groups.Add(new NoteGroup { Name = name, StartIndex = Notes.Count });
        return Groups.Count - 1;
    }

    public int AddNoteToGroup(int groupIndex, NoteEntity note)
    {
        // The unsigned cast rejects negatives and too-large indices in one test, because -1
        // becomes a very large value.
        if ((uint)groupIndex >= Groups.Count) throw new ArgumentOutOfRangeException(nameof(groupIndex));
        note.GroupIndex = groupIndex;
        // Missing font and text get usable defaults: Arial, size 20 when the size is non-finite or
        // not positive, and empty text instead of null.
        if (string.IsNullOrWhiteSpace(note.FontFamily)) note.FontFamily = "Arial";
        if (!double.IsFinite(note.FontSize) || note.FontSize <= 0) note.FontSize = 20;
        note.Text ??= string.Empty;
        var group = Groups[groupIndex];
        // A group with notes must end at the end of Notes. If group A holds indices 0..2 and group
        // B then adds index 3, adding to A throws because 0+3 != 4.
        if (group.Count == 0) group.StartIndex = Notes.Count;
        else if (group.StartIndex + group.Count != Notes.Count)
            throw new InvalidOperationException("Append notes only to the last contiguous group.");
        Notes.Add(note);
        group.Count++;
        return Notes.Count - 1;
    }

    public IEnumerable<NoteEntity> GetNotesOfGroup(int groupIndex)
    {
        if ((uint)groupIndex >= Groups.Count) yield break;
        var group = Groups[groupIndex];
        // The range is clipped to the list length, and notes whose GroupIndex differs are skipped.
        for (var i = group.StartIndex; i < group.StartIndex + group.Count && i < Notes.Count; i++)
            if ((uint)i < Notes.Count && Notes[i].GroupIndex == groupIndex) yield return Notes[i];
    }
}
