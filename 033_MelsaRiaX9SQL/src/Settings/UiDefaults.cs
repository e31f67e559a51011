/*
 * A serializable store of visibility flags by key, with a lookup that falls back to a default
 * supplied by the caller.
 */
using System;
using System.Reflection;
using System.Xml.Serialization;

namespace MelsaRia.X9SQL.Settings
{
    [System.Reflection.Obfuscation(Exclude = true)]
    [Serializable]
    public class UiDefaults
    {
        public SerializableDictionary<string, bool> Visibility { get; set; } 

        public UiDefaults()
        {
            Visibility = new SerializableDictionary<string, bool>();
        }
        /// <summary>
        /// Returns the stored flag when the key is present and defaultVisibility otherwise, so keys
        /// that were never saved keep the caller's default.
        /// </summary>
        public bool GetVisibility(string key, bool defaultVisibility)
        {
            if (!Visibility.ContainsKey(key))
                return defaultVisibility;

            return Visibility[key];
        }
    }
}
