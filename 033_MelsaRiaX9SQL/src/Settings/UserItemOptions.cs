/*
 * A serializable per-user options container; a new instance already holds an empty UiDefaults to
 * query.
 */
using System.Reflection;

namespace MelsaRia.X9SQL.Settings
{
    [System.Reflection.Obfuscation(Exclude = true)]
    [System.Serializable()]
    public class UserItemOptions
    {
        public UiDefaults UiDefaults { get; set; }

        public UserItemOptions()
        {
            UiDefaults = new UiDefaults();
        }
    }
}
