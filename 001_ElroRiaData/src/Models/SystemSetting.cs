/*
 * Holds one named setting with its id, data type and string value, and formats these values as
 * text for display.
 */
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class SystemSetting
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public SettingDataType Type { get; set; }
        public string Value { get; set; }

        public override string ToString()
        {
            try
            {
                return string.Format("Setting {0} (id={1} type={2} value={3}", Name, Id, Type, Value);
            }
            catch
            {
                // If formatting throws, the fallback text ends with object.ToString(), which is
                // the type's full name.
                return "Unable to format full settings string. " + base.ToString();
            }
        }
    } // class SystemSetting
}
