using System;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Marks a property that GetFilteredProperties leaves out (copying, comparing and exporting an item's fields).
    /// </summary>
    public class ExcludePropertyAttribute : Attribute
    {
    }
}
