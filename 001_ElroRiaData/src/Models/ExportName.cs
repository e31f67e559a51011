/*
 * Immutable export name record of id, type, name and inactive flag. IsValid reports through its
 * out message and joins both failures when both occur: the type must be non-blank and at most 50
 * characters, the name non-blank and at most 250, so a 251-character name fails.
 */
namespace ElroRia.Data.Models
{
    public class ExportName
    {
        public int Id { get; }
        public string Type { get;  }
        public string Name { get;  }
        public bool Inactive { get; }

        public ExportName(int id, string type, string name, bool inactive)
        {
            Id = id;
            Type = type;
            Name = name;
            Inactive = inactive;
        }

        public bool IsValid(out string errorMessage)
        {
            bool isValid = true;
            errorMessage = string.Empty;
            if (string.IsNullOrWhiteSpace(Type) || Type.Length > 50)
            {
                isValid = false;
                errorMessage += "The export type must be a string with a max size of 50 and cannot be empty.";
            }
            if (string.IsNullOrWhiteSpace(Name) || Name.Length > 250)
            {
                isValid = false;
                errorMessage += "The export name must be a string with a max size of 250 and cannot be empty.";
            }
            return isValid;
        }
    }
}
