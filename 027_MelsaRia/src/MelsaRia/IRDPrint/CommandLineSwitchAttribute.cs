/*
 * Declares the attributes that mark properties of a settings object as command-line switches. The
 * abstract base carries the switch name, help text, default text, optional flag and a
 * semicolon-separated list of allowed values. Each subclass fixes DataType, the placeholder that
 * usage output shows in angle brackets after the switch. The parser's constructor turns a property
 * holding one of these into a SwitchRecord whose value type comes from the property, not from the
 * attribute chosen. A separate alias attribute adds extra names to such a switch.
 */
using System;

namespace MelsaRia.IRDPrint
{
    [AttributeUsage(AttributeTargets.Property)]
    public abstract class CommandLineSwitchAttribute : System.Attribute
    {
        public string Name { get; private set; }
        public string Description { get; private set; }
        public string DefaultValue { get; set; }
        public bool Optional { get; set; }
        public string AllowedValues { get; set; }
        public string DataType { get; protected set; }
        public CommandLineSwitchAttribute(string name, string description)
        {
            this.Name = name;
            this.Description = description;
            // Switches are required unless a declaration sets Optional; DefaultValue and
            // AllowedValues stay null when not given.
            this.Optional = false;
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class NummericSwitchAttribute : CommandLineSwitchAttribute
    {
        public NummericSwitchAttribute(string name, string description)
            : base(name, description)
        {
            DataType = "number";
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class StringSwitchAttribute : CommandLineSwitchAttribute
    {
        public StringSwitchAttribute(string name, string description)
            : base(name, description)
        {
            DataType = "string";
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class DateSwitchAttribute : CommandLineSwitchAttribute
    {
        public DateSwitchAttribute(string name, string description)
            : base(name, description)
        {
            DataType = "yyyymmdd";
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class BoolSwitchAttribute : CommandLineSwitchAttribute
    {
        public BoolSwitchAttribute(string name, string description)
            : base(name, description)
        {
            // An empty DataType means usage prints no placeholder, which fits bool switches that
            // take no value.
            DataType = "";
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class BoundedSwitchAttribute : NummericSwitchAttribute
    {
        /// <summary>
        /// These bounds are written into the verbose usage line as "(min to max)".
        /// </summary>
        public int Minimum { get; set; }
        public int Maximum { get; set; }
        public BoundedSwitchAttribute(string name, string description)
            : base(name, description)
        {
            DataType = "number";
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class EnumSwitchAttribute : CommandLineSwitchAttribute
    {
        public EnumSwitchAttribute(string name, string description)
            : base(name, description)
        {
            DataType = "value";
        }
    }
    /// <summary>
    /// Each alias is added to the switch's alias list and matched after a -, -- or / prefix, just
    /// like the primary name.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class CommandLineAliasAttribute : System.Attribute
    {
        public string Alias { get; private set; }
        public CommandLineAliasAttribute(string alias)
        {
            this.Alias = alias;
        }
    }

}
