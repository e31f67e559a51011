/*
 * Holds a command name and description that the parser lists in usage and matches against the
 * first argument, with IsSet marking the chosen command.
 */
namespace MelsaRia.IRDPrint
{
    public class CommandRecord
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public bool IsSet { get; set; }
        public CommandRecord(string name, string description)
        {
            this.Name = name;
            this.Description = description;
            this.IsSet = false;
        }

        public string Usage(string prefix, bool verbose) {
            string str = Name;

            return str;
        }
    }
}
