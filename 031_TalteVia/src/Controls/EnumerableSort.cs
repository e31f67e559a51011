using System;
using System.Collections.Generic;
using System.Linq;

/// <summary>Sorts a sequence by the property named in a grid's sort expression (ucFolderBrowser).</summary>
public static class EnumerableSort
{
    public static IEnumerable<T> OrderBy<T>(this IEnumerable<T> source, string propertyName, bool ascending)
    {
        var property = typeof(T).GetProperty(propertyName);
        Func<T, object> key = item => property.GetValue(item, null);
        return ascending ? source.OrderBy(key) : source.OrderByDescending(key);
    }
}
