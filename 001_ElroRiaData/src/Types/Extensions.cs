using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace ElroRia.Data.Types
{
    public static class Extensions
    {
        /// <summary>
        /// Returns true if itemType is not a check, false if it's a check.
        /// </summary>
        /// <param name="itemType"></param>
        /// <returns></returns>
        public static bool IsNonCheckType(this ItemType itemType)
        {
            // Any value other than Check, including undefined values, counts as a non-check.
            return itemType == ItemType.Check ? false : true;
        }

        public static bool UsesTransaction(this ImageInputTypes imageInputType)
        {
            return ImageInputType.UsesTransaction(imageInputType);
        }

        /// <summary>
        /// The [Description] text of an enum value, else its name.
        /// </summary>
        public static string GetEnumValueDescription(this Enum value)
        {
            var field = value.GetType().GetField(value.ToString());
            var attribute = field == null ? null : (DescriptionAttribute)Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute));
            return attribute?.Description ?? value.ToString();
        }

        /// <summary>
        /// Flag helpers of the [Flags] focus and status enums: Add sets, Remove clears, Contains tests the flag's bits.
        /// </summary>
        public static T Add<T>(this T value, T flag) where T : struct, Enum
        {
            return (T)Enum.ToObject(typeof(T), Convert.ToInt64(value) | Convert.ToInt64(flag));
        }

        public static T Remove<T>(this T value, T flag) where T : struct, Enum
        {
            return (T)Enum.ToObject(typeof(T), Convert.ToInt64(value) & ~Convert.ToInt64(flag));
        }

        public static bool Contains<T>(this T value, T flag) where T : struct, Enum
        {
            return (Convert.ToInt64(value) & Convert.ToInt64(flag)) == Convert.ToInt64(flag);
        }

        /// <summary>
        /// The [Description] text of a property, else the property name.
        /// </summary>
        public static string GetPropertyDescription(this Type type, string propertyName)
        {
            var property = type.GetProperty(propertyName);
            var attribute = property == null ? null : (DescriptionAttribute)Attribute.GetCustomAttribute(property, typeof(DescriptionAttribute));
            return attribute?.Description ?? propertyName;
        }

        /// <summary>
        /// The public instance properties not marked [ExcludeProperty].
        /// </summary>
        public static IEnumerable<PropertyInfo> GetFilteredProperties(this Type type)
        {
            return type.GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => !Attribute.IsDefined(p, typeof(Models.ExcludePropertyAttribute)));
        }
    }
}
