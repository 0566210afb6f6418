/*
 * Stores a set of (origin, target) arcs as a map from each origin to a list of its targets,
 * exposed as a dictionary whose stored values are all true. Before sealing, targets are appended
 * in insertion order. A hash set mirrors the most recently used row, so duplicate checks and
 * lookups on that row avoid a linear scan. Seal sorts every row once and drops that cache; after
 * that, lookups, inserts and removals use binary search. RemoveOrigins prunes whole rows by level.
 */
using System.Collections;

namespace QuavaRex.Pseudoflow;

/// <summary>Mutable arc set stored as target lists per origin.</summary>
public sealed class CompactArcDictionary : IDictionary<(int Origin, int Target), bool>, IDictionary
{
    /// <summary>
    /// Each origin maps to its targets. Remove can leave an empty list behind; only RemoveOrigins
    /// and Clear delete rows.
    /// </summary>
    private readonly Dictionary<int, List<int>> rows = new();
    /// <summary>
    /// Holds a copy of activeRow's targets and is used only while unsealed. It must be rebuilt
    /// whenever activeRow changes, or it would answer for the wrong row.
    /// </summary>
    private readonly HashSet<int> activeTargets = new();
    private int count;
    private int activeOrigin;
    private List<int>? activeRow;
    /// <summary>
    /// False until Seal and again after Clear. It chooses between insertion-order rows with the
    /// hash cache and sorted rows searched by binary search.
    /// </summary>
    private bool sorted;
    public int Count => count;
    internal IEnumerable<KeyValuePair<int, List<int>>> Rows => rows;
    public bool IsReadOnly => false;
    public ICollection<(int Origin, int Target)> Keys => new KeyView(this);
    /// <summary>
    /// Builds a fresh array of count true values, so unlike Keys it does not follow later changes.
    /// </summary>
    public ICollection<bool> Values => Enumerable.Repeat(true, count).ToArray();
    /// <summary>
    /// The getter throws for an absent arc. The setter accepts only true and, unlike Add, silently
    /// ignores an arc that is already present.
    /// </summary>
    public bool this[(int Origin, int Target) key] { get => ContainsKey(key) ? true : throw new KeyNotFoundException(); set { if (!value) { throw new ArgumentException("Precedence values must be true."); } TryAdd(key); } }
    public bool TryAdd((int Origin, int Target) key)
    {
        List<int>? row;
        // Fast path for consecutive arcs with the same origin: it reuses the cached row without a
        // dictionary lookup.
        if (!sorted && activeRow != null && activeOrigin == key.Origin)
        {
            row = activeRow;
        }
        else if (!rows.TryGetValue(key.Origin, out row))
        {
            rows.Add(key.Origin, row = new List<int>());
        }
        if (sorted)
        {
            // Sealed rows stay sorted because the complement of a negative result is the insertion
            // point. For example, searching [2,7] for 5 returns -2, and ~(-2)=1 inserts 5 between
            // 2 and 7.
            int index = row.BinarySearch(key.Target);
            if (index >= 0)
            {
                return false;
            }
            row.Insert(~index, key.Target);
        }
        else
        {
            // Switching rows rebuilds the set in time proportional to the row's length. Adding
            // (5,1), (5,2), (7,3), (5,4) to an empty instance rebuilds at (5,1), (7,3) and (5,4).
            if (!ReferenceEquals(activeRow, row))
            {
                activeTargets.Clear();
                activeTargets.UnionWith(row);
                activeOrigin = key.Origin;
                activeRow = row;
            }
            if (!activeTargets.Add(key.Target))
            {
                return false;
            }
            row.Add(key.Target);
        }
        count = checked(count + 1);
        return true;
    }
    /// <summary>
    /// Sealing lasts until Clear. It sorts and trims each row, then releases the hash cache, which
    /// sealed mode never reads.
    /// </summary>
    public void Seal()
    {
        if (sorted) { return; }
        foreach (List<int> row in rows.Values) { row.Sort(); row.TrimExcess(); }
        activeTargets.Clear();
        activeTargets.TrimExcess();
        activeRow = null;
        sorted = true;
    }
    public bool ContainsKey((int Origin, int Target) key)
    {
        if (!rows.TryGetValue(key.Origin, out List<int>? row))
        {
            return false;
        }
        if (sorted)
        {
            return row.BinarySearch(key.Target) >= 0;
        }
        // Unsealed rows are unordered, so only the cached row gets a hash lookup and any other row
        // is scanned linearly.
        return !ReferenceEquals(activeRow, row) || activeOrigin != key.Origin
            ? row.Contains(key.Target)
            : activeTargets.Contains(key.Target);
    }
    public bool Remove((int Origin, int Target) key)
    {
        if (!rows.TryGetValue(key.Origin, out List<int>? row))
        {
            return false;
        }
        int index = sorted ? row.BinarySearch(key.Target) : row.IndexOf(key.Target);
        if (index < 0)
        {
            return false;
        }
        row.RemoveAt(index);
        // Keeps the hash cache in step with the row, so later duplicate checks on this origin stay
        // correct.
        if (ReferenceEquals(activeRow, row))
        {
            _ = activeTargets.Remove(key.Target);
        }
        count = checked(count - 1);
        return true;
    }

    /// <summary>
    /// For each listed origin, drops its arcs. With preserveAdjacentLevels it keeps only targets
    /// whose level is exactly one above the origin's, so an origin at level 3 with targets at
    /// levels 4, 4 and 6 keeps two arcs. Rows left empty are deleted. progress receives the running
    /// number of origins processed, including origins that had no row.
    /// </summary>
    public void RemoveOrigins(IEnumerable<int> origins, int[] levels, bool preserveAdjacentLevels, Action<int>? progress = null)
    {
        // Rows may be emptied or deleted below, so the cache is dropped up front instead of being
        // tracked per change.
        activeRow = null;
        activeTargets.Clear();
        int completed = 0;
        foreach (int origin in origins)
        {
            if (rows.TryGetValue(origin, out List<int>? row))
            {
                int oldCount = row.Count;
                if (preserveAdjacentLevels)
                {
                    int nextLevel = checked(levels[origin] + 1);
                    row.RemoveAll(target => levels[target] != nextLevel);
                }
                else
                {
                    row.Clear();
                }
                // Subtracts exactly the removed arcs; a row going from 5 to 2 targets lowers the
                // count by 3.
                count = checked(count - (oldCount - row.Count));
                if (row.Count == 0)
                {
                    rows.Remove(origin);
                }
            }
            if (progress != null)
            {
                progress(++completed);
            }
        }
    }

    /// <summary>
    /// Also returns to unsealed mode, so later inserts append again.
    /// </summary>
    public void Clear() { rows.Clear(); activeTargets.Clear(); activeRow = null; sorted = false; count = 0; }
    public void Add((int Origin, int Target) key, bool value) { if (!value) { throw new ArgumentException("Precedence values must be true."); } if (!TryAdd(key)) { throw new ArgumentException("Duplicate precedence."); } }
    /// <summary>
    /// The out value and the return value are both the presence flag.
    /// </summary>
    public bool TryGetValue((int Origin, int Target) key, out bool value) => value = ContainsKey(key);
    public void Add(KeyValuePair<(int Origin, int Target), bool> item) => Add(item.Key, item.Value);
    public bool Contains(KeyValuePair<(int Origin, int Target), bool> item) => item.Value && ContainsKey(item.Key);
    public bool Remove(KeyValuePair<(int Origin, int Target), bool> item) => item.Value && Remove(item.Key);
    public void CopyTo(KeyValuePair<(int Origin, int Target), bool>[] array, int index)
    {
        ArgumentNullException.ThrowIfNull(array);
        if (index < 0 || index > array.Length || array.Length - index < count) { throw new ArgumentOutOfRangeException(nameof(index)); }
        foreach (KeyValuePair<(int, int), bool> pair in this) { array[index++] = pair; }
    }
    /// <summary>
    /// Yields arcs row by row in dictionary order. Within a row, targets come in insertion order
    /// before Seal and in ascending order after it.
    /// </summary>
    public IEnumerator<KeyValuePair<(int Origin, int Target), bool>> GetEnumerator()
    {
        foreach (KeyValuePair<int, List<int>> row in rows)
        {
            foreach (int target in row.Value)
            {
                yield return new KeyValuePair<(int, int), bool>((row.Key, target), true);
            }
        }
    }
    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    bool IDictionary.IsFixedSize => false;
    bool IDictionary.IsReadOnly => false;
    ICollection IDictionary.Keys => (ICollection)Keys;
    ICollection IDictionary.Values => (ICollection)Values;
    /// <summary>
    /// Absent arcs and keys that are not (int, int) tuples read as null. The setter goes through
    /// the typed indexer, so a false value still throws.
    /// </summary>
    object? IDictionary.this[object key] { get => key is ValueTuple<int, int> arc && ContainsKey(arc) ? true : null; set => this[((int Origin, int Target))key] = (bool)value!; }
    void IDictionary.Add(object key, object? value) => Add(((int, int))key, (bool)value!);
    bool IDictionary.Contains(object key) => key is ValueTuple<int, int> arc && ContainsKey(arc);
    void IDictionary.Remove(object key) { if (key is ValueTuple<int, int> arc) { _ = Remove(arc); } }
    IDictionaryEnumerator IDictionary.GetEnumerator() => new DictionaryEnumerator(GetEnumerator());
    bool ICollection.IsSynchronized => false;
    object ICollection.SyncRoot => this;
    void ICollection.CopyTo(Array array, int index)
    {
        foreach (KeyValuePair<(int, int), bool> pair in this) { array.SetValue(new DictionaryEntry(pair.Key, true), index++); }
    }
    /// <summary>
    /// Live read-only view: Count, Contains and enumeration go through the owner, so the view
    /// reflects later changes. The mutating members throw.
    /// </summary>
    private sealed class KeyView(CompactArcDictionary owner) : ICollection<(int Origin, int Target)>, ICollection
    {
        public int Count => owner.Count;
        public bool IsReadOnly => true;
        public bool Contains((int, int) key) => owner.ContainsKey(key);
        public IEnumerator<(int Origin, int Target)> GetEnumerator()
        {
            foreach (KeyValuePair<int, List<int>> row in owner.rows)
            {
                foreach (int target in row.Value)
                {
                    yield return (row.Key, target);
                }
            }
        }
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void CopyTo((int, int)[] array, int index)
        {
            ArgumentNullException.ThrowIfNull(array);
            if (index < 0 || index > array.Length || array.Length - index < Count) { throw new ArgumentOutOfRangeException(nameof(index)); }
            foreach ((int, int) key in this) { array[index++] = key; }
        }
        public void Add((int, int) key) => throw new NotSupportedException();
        public bool Remove((int, int) key) => throw new NotSupportedException();
        public void Clear() => throw new NotSupportedException();
        bool ICollection.IsSynchronized => false;
        object ICollection.SyncRoot => owner;
        void ICollection.CopyTo(Array array, int index) { foreach ((int, int) key in this) { array.SetValue(key, index++); } }
    }
    private sealed class DictionaryEnumerator(IEnumerator<KeyValuePair<(int, int), bool>> inner) : IDictionaryEnumerator
    {
        public DictionaryEntry Entry => new(inner.Current.Key, true);
        public object Key => inner.Current.Key;
        public object? Value => true;
        public object Current => Entry;
        public bool MoveNext() => inner.MoveNext();
        public void Reset() => inner.Reset();
    }
}
