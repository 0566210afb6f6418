/*
 * Builds the filter list that is posted as a query body. Each AddFilter call appends a named entry
 * whose values are a string array, and the single-value overload wraps its value in a one-element
 * array. Calling it twice with the same name keeps two separate entries.
 */
using System.Collections.Generic;

namespace OreControl.Models
{
    public class SearchFilters
    {
        public List<SearchFilter> Filters { get; set; } = new List<SearchFilter>();

        public void AddFilter(string name, string value)
        {
            Filters.Add(new SearchFilter { Name = name, Value = new[] { value } });
        }
        public void AddFilter(string name, string[] values)
        {
            Filters.Add(new SearchFilter { Name = name, Value = values });
        }
    }

    public class SearchFilter
    {
        public string Name { get; set; } = "";
        public string[] Value { get; set; } = System.Array.Empty<string>();
    }
}
