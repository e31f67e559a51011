/*
 * Describes one switch: its names, value type, help text, allowed values and whether it is
 * required, plus where its parsed value goes. A record may be bound, through a getter, a setter
 * and an owner object, to a property of a settings object. Notify then writes parsed values into
 * that property, and Value reads the property back, falling back to the record's own stored copy.
 * Usage renders the record as help text for the parser's usage output.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace MelsaRia.IRDPrint
{
    public class SwitchRecord
    {
        private object m_value;

        /// <summary>
        /// Set only by the attribute-based constructor; Usage reads DataType and bounds from it, so
        /// records created by name have no type placeholder.
        /// </summary>
        public CommandLineSwitchAttribute m_attribute;

        public string Name { get; set; }
        public string Description { get; set; }

        /// <summary>
        /// Returns the bound property's value, or null when the record is unbound or the property
        /// holds null.
        /// </summary>
        public object ReadValue() {
            if (PropertyOwner != null && this.fnGet != null) {
                object val = fnGet.Invoke(PropertyOwner, null);
                if (val != null)
                    return val;
            }
            return null;
        }

        /// <summary>
        /// A bound bool or int property never reads as null, so for those Value is the property's
        /// value even before parsing; an unbound record such as help yields null until Notify runs.
        /// </summary>
        public object Value {
            get {
                object val = ReadValue();
                if (val == null) {
                    return m_value;
                }
                return val;
            }
        }

        public object InternalValue {
            get {
                return m_value;
            }
        }
        public Type Type { get; private set; }
        public List<string> Aliases { get; private set; }
        public string Usage(string prefix, bool verbose) {
            // Builds text such as "--dpi <number>", padded to 38 columns, then the description and
            // "[default: 200]"; aliases follow the name after | with no prefix, as in
            // "--help|h|?".
            string s = prefix + "--" + Name;
            foreach (string alias in Aliases)
                s = s + "|" + alias;
            s = s + " ";
            if (this.m_attribute != null) {
                if (!string.IsNullOrWhiteSpace(m_attribute.DataType))
                    s = s + "<" + m_attribute.DataType + ">";
            }
            if (verbose)
            {
                s = s.PadRight(38) + this.Description;
                if (this.m_attribute is BoundedSwitchAttribute) {
                    BoundedSwitchAttribute bsa = (BoundedSwitchAttribute)this.m_attribute;
                    s = s + " (" + bsa.Minimum.ToString() + " to " + bsa.Maximum.ToString() + ")";
                }
                string d = DefaultValue;
                if (!string.IsNullOrWhiteSpace(d))
                    s = s + " [default: " + d + "]";
                s = s + "\n";
                // Allowed values are listed one per line, indented 42 spaces, between blank lines.
                List<string> l = this.Enumerations;
                if (l.Count > 0)
                {
                    s = s + "\n";
                    foreach (string ss in l)
                        s = s + new string(' ', 42) + ss + "\n";
                    s = s + "\n";
                }
            }
            return s;
        }
        public bool IsOptional { get; set; }
        public string DefaultValue { get; set; }
        public bool IsSet { get; private set; }
        public List<string> Enumerations { get; set; }

        public MethodInfo fnGet { private get; set; }
        public MethodInfo fnSet { private get; set; }
        public object PropertyOwner { private get; set; }

        public SwitchRecord(string name, string description, Type type) {
            // Only these value types can be converted by HandleSwitches, so any other type is
            // refused here.
            if (type != typeof(bool) && type != typeof(string) && type != typeof(int) && !type.IsEnum && type != typeof(DateTime))
                throw new System.ArgumentException("Currently, only int, bool, string, DateTime and enumerations are supported.");
            Aliases = new List<string>();
            this.Type = type;
            this.Description = description;
            this.Name = name;
            this.IsOptional = false;
            this.DefaultValue = "";
            this.IsSet = false;
            this.Enumerations = new List<string>();
            // For an enum the member names become the allowed values, so the parser accepts them
            // in any case.
            if (type.IsEnum)
                this.Enumerations.AddRange(Enum.GetNames(this.Type));
        }

        public SwitchRecord(CommandLineSwitchAttribute attribute, Type type) {
            if (type != typeof(bool) && type != typeof(string) && type != typeof(int) && !type.IsEnum && type != typeof(DateTime))
                throw new System.ArgumentException("Currently, only int, bool, string, DateTime and enumerations are supported.");
            Aliases = new List<string>();
            this.m_attribute = attribute;
            this.Type = type;
            this.Description = attribute.Description;
            this.Name = attribute.Name;
            this.IsOptional = attribute.Optional;
            this.DefaultValue = attribute.DefaultValue;
            this.IsSet = false;
            this.Enumerations = new List<string>();
            // AllowedValues is split on ';' only for non-enum types; for an enum its own names
            // take precedence.
            if (type.IsEnum)
                this.Enumerations.AddRange(Enum.GetNames(this.Type));
            else if (!string.IsNullOrWhiteSpace(attribute.AllowedValues))
            {
                string[] vs = attribute.AllowedValues.Split(new char[] { ';' });
                this.Enumerations.AddRange(vs);
            }
        }

        public void AddAlias(string alias) {
            Aliases.Add(alias);
        }

        /// <summary>
        /// The bound setter runs first, so a value the property setter rejects throws before the
        /// value is stored or IsSet changes; a repeated switch overwrites the earlier value.
        /// </summary>
        public void Notify(object value) {
            if (this.PropertyOwner != null && this.fnSet != null) {
                fnSet.Invoke(this.PropertyOwner, new object[] { value });
            }
            m_value = value;
            IsSet = true;
        }
    }
}
