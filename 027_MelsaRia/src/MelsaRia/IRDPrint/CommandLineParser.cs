/*
 * Parses the process's command line against a set of registered commands and switches. The
 * attribute-reading constructor turns each property of a settings object that carries a
 * CommandLineSwitchAttribute into a SwitchRecord bound to that property, next to a built-in help
 * switch; more commands and switches can be added before Parse. Parse works on a list of the
 * arguments in a fixed order: the first must name a command, switch/value pairs are consumed
 * wherever they appear, and the first token left over must be an existing file. Parsed values are
 * read back through the indexer, and ShowUsage prints the syntax built from the same records.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Globalization;

namespace MelsaRia.IRDPrint {
    public class CommandLineParser {
        /// <summary>
        /// Kept apart from m_switches so HandleSwitches can check whether help was requested; it
        /// has no bound property, so its value lives only in the record.
        /// </summary>
        private SwitchRecord m_help;

        private List<CommandRecord> m_commands = new List<CommandRecord>();
        private List<SwitchRecord> m_switches = new List<SwitchRecord>();

        /// <summary>
        /// Holds the arguments still unconsumed; each stage removes the tokens it uses, so later
        /// stages see only what is left.
        /// </summary>
        private List<string> m_arguments;

        public string ApplicationName { get; private set; }
        public string Command { get; private set; }
        public string File { get; private set; }

        /// <summary>
        /// Runs after the switches are removed, so the file may appear before, between or after
        /// switches; for "ird --dpi 300 in.x9" the list is down to ["in.x9"] here. An unknown
        /// dashed token left earlier in the list would be taken as the file and fail the existence
        /// check.
        /// </summary>
        private void CheckFile() {
            if (m_arguments.Count == 0)
                throw new System.ArgumentException("No file specified.");
            string s = m_arguments[0];
            m_arguments.RemoveAt(0);
            Console.WriteLine("FILE: " + s);
            if (!System.IO.File.Exists(s))
                throw new System.ArgumentException("File name is invalid or file does not exist.");
            File = s;
        }
        /// <summary>
        /// Only the very first remaining argument is compared, case-sensitively, with the command
        /// names; a command written later on the line is not found.
        /// </summary>
        private void HandleCommands() {
            bool found = false;

            if (m_arguments.Count > 0) {
                string cmd = m_arguments[0];
                foreach (CommandRecord rec in m_commands) {
                    if (rec.Name == cmd) {
                        Command = rec.Name;
                        m_arguments.RemoveAt(0);
                        rec.IsSet = true;
                        found = true;
                        break;
                    }
                }
            }

            if (!found)
                throw new System.ArgumentException("Command not specified.");
        }
        private void HandleSwitches() {
            // A token counts as a switch only if it starts with -, -- or /; the prefix length goes
            // into hyph and is cut off before the name is compared. Tokens with no prefix, or with
            // a name no record has, stay in the list.
            for (int i = 0; i < m_arguments.Count; i++) {
                string s = m_arguments[i];
                int hyph = -1;
                if (s[0] == '-') {
                    hyph = 1;
                    if (s[1] == '-')
                        hyph++;
                }
                else if (s[0] == '/')
                    hyph = 1;

                if (hyph > 0) {
                    s = s.Substring(hyph);
                    foreach (SwitchRecord rec in m_switches) {
                        // Name and alias matching is case-sensitive here, unlike the indexer and
                        // the enumeration check.
                        if (s == rec.Name || rec.Aliases.Contains(s)) {
                            // A bool switch takes no value: its presence sets it to true, and i--
                            // makes the loop look at the token that slid into this slot.
                            if (rec.Type == typeof(bool)) {
                                rec.Notify(true);
                                m_arguments.RemoveAt(i--);
                            }
                            else {
                                // A non-bool switch given as the last token has no value to
                                // consume.
                                if (i == m_arguments.Count - 1)
                                    throw new System.ArgumentException("The argument, \"" + rec.Name + "\", did not have a value.");
                                string nextVal = m_arguments[i + 1];
                                List<string> enumerations = rec.Enumerations;
                                // When the record has enumerations (enum names or AllowedValues),
                                // the value must equal one of them ignoring case before any
                                // conversion is tried.
                                if (enumerations.Count > 0) {
                                    bool foundIt = false;
                                    foreach (string q in enumerations) {
                                        if (string.Compare(q, nextVal, true) == 0) {
                                            foundIt = true;
                                            break;
                                        }
                                    }
                                    if (!foundIt)
                                        throw new System.ArgumentException("Argument specified for \"" + rec.Name + "\" is not a valid value.");
                                }
                                // The value is converted to the record's type; int.Parse,
                                // Enum.Parse and ParseExact throw on bad text, and that exception
                                // propagates out of Parse. Dates must be exactly in yyyyMMdd form
                                // under the invariant culture.
                                if (rec.Type == typeof(string))
                                    rec.Notify(nextVal);
                                else if (rec.Type == typeof(int))
                                    rec.Notify(int.Parse(nextVal));
                                else if (rec.Type.IsEnum)
                                    rec.Notify(Enum.Parse(rec.Type, nextVal, true));
                                else if (rec.Type == typeof(DateTime))
                                    rec.Notify(DateTime.ParseExact(nextVal, "yyyyMMdd", CultureInfo.InvariantCulture));
                                // The switch and its value are removed together, so both calls use
                                // index i, and i-- revisits the slot now holding the next token.
                                m_arguments.RemoveAt(i);
                                m_arguments.RemoveAt(i);
                                i--;
                            }
                        }
                    }
                }
            }
            // Required switches are enforced only when help is not set and the process got at
            // least one argument.
            if (m_help.Value == null || ((bool)m_help.Value) == false) {
                if (Environment.GetCommandLineArgs().Length > 1) {
                    foreach (SwitchRecord rec in m_switches) {
                        if (rec.IsOptional == false && rec.IsSet == false)
                            throw new System.ArgumentException("The required argument, \"" + rec.Name + "\", was not specified.");
                    }
                }
            }

            // Help prints usage here, after all switches are consumed, and Parse still goes on to
            // CheckFile afterwards.
            if (m_help.Value != null && ((bool)m_help.Value) == true)
                ShowUsage();
        }

        /// <summary>
        /// Looks up by primary name ignoring case (aliases are not searched) and returns
        /// SwitchRecord.Value, so a bound property's current value comes back even when the switch
        /// was never given; an unknown name gives null.
        /// </summary>
        public object this[string name] {
            get {
                foreach (SwitchRecord rec in m_switches) {
                    if (string.Compare(rec.Name, name, true) == 0)
                        return rec.Value;
                }
                return null;
            }
        }

        public List<string> UnhandledSwitches {
            get
            {
                return new List<string>();
            }
        }

        public CommandLineParser(string commandLine) {
        }

        /// <summary>
        /// Help is registered first and always; then every public member is scanned, and only
        /// properties get a record, bound to the getter and setter on this object.
        /// </summary>
        public CommandLineParser(string commandLine, object classForAutoAttributes) {
            this.Command = "";
            this.File = "";
            // always: help [& (h or ?)]"--help;-h;-?;/help;/h;/?"

            m_help = new SwitchRecord("help", "Show usage", typeof(bool));
            m_help.IsOptional = true;
            m_help.AddAlias("h");
            m_help.AddAlias("?");
            m_switches.Add(m_help);

            MemberInfo[] members = classForAutoAttributes.GetType().GetMembers();
            foreach (MemberInfo prop in members) {
                object[] attrs = prop.GetCustomAttributes(false);
                // look for CommandLineSwitchAttribute first
                if (attrs.Length > 0) {
                    SwitchRecord switchRec = null;
                    // Only the first switch attribute on a property is used, because the break
                    // ends the scan.
                    foreach (object attrobj in attrs) {
                        if (attrobj is CommandLineSwitchAttribute) {
                            CommandLineSwitchAttribute attr = attrobj as CommandLineSwitchAttribute;
                            if (prop is PropertyInfo) {
                                PropertyInfo propinfo = prop as PropertyInfo;
                                switchRec = new SwitchRecord(attr, propinfo.PropertyType);
                                switchRec.fnGet = propinfo.GetGetMethod();
                                switchRec.fnSet = propinfo.GetSetMethod();
                                switchRec.PropertyOwner = classForAutoAttributes;
                                break;
                            }
                        }
                    }
                    if (switchRec != null) {
                        // Alias attributes count only on a property that also has a switch
                        // attribute.
                        foreach (object attrobj in attrs) {
                            if (attrobj is CommandLineAliasAttribute) {
                                CommandLineAliasAttribute attr = (CommandLineAliasAttribute)attrobj;
                                switchRec.AddAlias(attr.Alias);
                            }
                        }
                        if (m_switches != null)
                            m_switches.Add(switchRec);
                    }
                }
            }
        }

        public void AddCommand(string name, string description) {
            CommandRecord r = new CommandRecord(name, description);
            m_commands.Add(r);
        }

        public void AddSwitch(string name, string description, Type type) {
            SwitchRecord r = new SwitchRecord(name, description, type);
            m_switches.Add(r);
        }

        /// <summary>
        /// names[0] becomes the primary name and the rest become aliases, so names must hold at
        /// least one entry.
        /// </summary>
        public void AddSwitch(string[] names, string description, Type type) {
            SwitchRecord r = new SwitchRecord(names[0], description, type);
            for (int i = 1; i < names.Length; i++)
                r.AddAlias(names[i]);
            m_switches.Add(r);
        }

        public void AddSwitch(SwitchRecord rec) {
            this.m_switches.Add(rec);
        }

        /// <summary>
        /// Element 0 of GetCommandLineArgs is the program itself and is dropped. The stages run in
        /// the order commands, switches, file, each removing what it consumes; a failure throws
        /// rather than returning false, so the result is true whenever Parse returns.
        /// </summary>
        public bool Parse(bool checkFile) {
            m_arguments = new List<string>(Environment.GetCommandLineArgs());
            if (m_arguments.Count > 0)
                m_arguments.RemoveAt(0);

            ApplicationName = System.Diagnostics.Process.GetCurrentProcess().ProcessName;

            HandleCommands();
            HandleSwitches();

            if (checkFile)
                CheckFile();

            return true;
        }

        /// <summary>
        /// Unlike the indexer, returns only the value stored by Notify and ignores the bound
        /// property, so it stays null until the switch is parsed.
        /// </summary>
        public object InternalValue(string name) {
            foreach (SwitchRecord rec in m_switches) {
                if (string.Compare(rec.Name, name, true) == 0)
                    return rec.InternalValue;
            }
            return null;
        }

        /// <summary>
        /// Sorting by primary name keeps the option listing alphabetical; a later record with the
        /// same name replaces the earlier one.
        /// </summary>
        public void ShowUsage()
        {
            SortedDictionary<string, SwitchRecord> sortedRecs = new SortedDictionary<string, SwitchRecord>();
            foreach (SwitchRecord rec in m_switches)
            {
                sortedRecs[rec.Name] = rec;
            }

            Console.WriteLine();
            // ApplicationName is set by Parse; if usage is shown before Parse ran, the line begins
            // with just "usage: ".
            string usageStr = "usage: " + ApplicationName;
            if (m_commands.Count > 0)
            {
                usageStr += " " + m_commands[0].Name;
                for (int i = 1; i < m_commands.Count; i++)
                    usageStr += "|" + m_commands[i].Name;
            }
            // Required switches are spelled out on the usage line, while optional ones are only
            // counted so a single [options] marker can stand for them.
            int optCount = 0;
            foreach (KeyValuePair<string, SwitchRecord> pair in sortedRecs)
            {
                if (pair.Value.IsOptional == false)
                    usageStr += " " + pair.Value.Usage("", false);
                else
                    optCount++;
            }
            if (optCount > 0)
                usageStr += " [options]";
            Console.WriteLine(usageStr);
            Console.WriteLine();
            if (m_commands.Count > 0)
            {
                Console.WriteLine("    commands:");
                Console.WriteLine();
                for (int i = 0; i < m_commands.Count; i++)
                    Console.WriteLine("        " + m_commands[i].Name.PadRight(30) + m_commands[i].Description);
                Console.WriteLine();
            }

            Console.WriteLine("    options:");
            Console.WriteLine();
            usageStr = "";
            // The verbose form gives each switch its padded description, range, default and
            // allowed values, with each entry ending in a newline, hence Write rather than
            // WriteLine.
            foreach (KeyValuePair<string, SwitchRecord> pair in sortedRecs)
            {
                usageStr += pair.Value.Usage("        ", true);
            }
            Console.Write(usageStr);
        }
    }
}
