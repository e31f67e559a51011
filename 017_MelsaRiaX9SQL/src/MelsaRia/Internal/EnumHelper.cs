/*
 * Turns enum values into display text and lookup tables. A single value resolves to the
 * DescriptionAttribute text of its member, falling back to the member name. ToList and
 * GetAllUsingDisplayDescription build on that lookup, while GetAll and GetAllByName map between
 * int values and member names directly. The generic methods check at run time that the type
 * argument is an enum.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace MelsaRia.Internal
{
    public class EnumHelper
    {
        /// <summary>
        /// Gets the enum value description.
        /// </summary>
        /// <param name="value">The value.</param>
        public static string GetEnumValueDescription(object value)
        {
            var result = string.Empty;

            if (value != null)
            {
                // The runtime type is used, so a boxed enum resolves to its member. A boxed int 5
                // resolves against Int32 and comes back as "5" through the ArgumentException
                // branch.
                Type type = value.GetType();
                result = GetEnumValueDescription(value, type);
            }

            return result;
        }

        public static string GetEnumValueDescription(object value, Type type)
        {
            var result = string.Empty;

            if (value != null)
            {
                try
                {
                    // Get the enum name
                    result = System.Enum.GetName(type, value);
                    // GetName returns null for a value with no member. GetField(null) then throws
                    // ArgumentNullException, which turns into an empty result.
                    object[] attributes = type.GetField(result).GetCustomAttributes(typeof(DescriptionAttribute), false);

                    DescriptionAttribute description = null;
                    if (attributes.Length > 0)
                    {
                        // Only the first DescriptionAttribute counts; members without one keep
                        // their name.
                        description = (DescriptionAttribute)attributes[0];
                    }
                    if (description != null)
                    {
                        result = description.Description;
                    }
                }
                catch (ArgumentNullException)
                {
                    result = string.Empty;
                }
                catch (ArgumentException)
                {
                    // A type that is not an enum, or a value that does not fit it, makes GetName
                    // throw, and the value's own text is returned instead.
                    result = value.ToString();
                }
            }

            return result;
        }

        public static IList ToList(Type type)
        {
            if (type == null)
            {
                throw new ArgumentNullException("type");
            }

            ArrayList list = new ArrayList();
            Array enumValues = System.Enum.GetValues(type);

            // Each entry pairs the enum value with its description, looked up through the value's
            // own enum type.
            foreach (Enum value in enumValues)
            {
                list.Add(new KeyValuePair<Enum, string>(value, GetEnumValueDescription(value)));
            }

            return list;
        }

        public static IDictionary<int, string> GetAll<TEnum>() where TEnum : struct
        {
            var enumerationType = typeof(TEnum);

            if (!enumerationType.IsEnum)
                throw new ArgumentException("Enumeration type is expected.");

            var dictionary = new Dictionary<int, string>();

            // The cast unboxes each value as int, so the enum must be int-based. Members that
            // share a value repeat a key and make Add throw.
            foreach (int value in Enum.GetValues(enumerationType))
            {
                var name = Enum.GetName(enumerationType, value);
                dictionary.Add(value, name);
            }

            return dictionary;
        }
        public static IDictionary<string, int> GetAllByName<TEnum>() where TEnum : struct
        {
            var enumerationType = typeof(TEnum);

            if (!enumerationType.IsEnum)
                throw new ArgumentException("Enumeration type is expected.");

            var dictionary = new Dictionary<string, int>();
            int count = 1;
            foreach (string name in Enum.GetNames(enumerationType))
            {
                // Parse returns the boxed enum, so this cast also needs an int-based enum. count
                // is the 1-based position of the name being added and is used only in the error
                // text.
                int value = (int)Enum.Parse(enumerationType, name);
                try
                {
                    // Each member name is its own key, so aliases sharing a value are all listed.
                    dictionary.Add(name, value);
                    count++;
                }
                catch (Exception ex)
                {
                    throw new Exception(String.Format("Error with enum {0} near line {1}", value, count), ex);
                }
            }

            return dictionary;
        }

        public static IDictionary<int, string> GetAllUsingDisplayDescription<TEnum>() where TEnum : struct
        {
            var enumerationType = typeof(TEnum);

            if (!enumerationType.IsEnum)
                throw new ArgumentException("Enumeration type is expected.");

            var dictionary = new Dictionary<int, string>();

            foreach (int value in Enum.GetValues(enumerationType))
            {
                // The int is passed together with the enum type, so the lookup finds the member
                // even though the value is not boxed as the enum.
                var description = GetEnumValueDescription(value, enumerationType);
                dictionary.Add(value, description);
            }

            return dictionary;
        }
    }
}
