/*
 * Immutable export type with an inactive flag. IsValid accepts a type that is non-blank and no
 * longer than 50 characters, so 50 passes and 51 fails, and returns the reason through the out
 * parameter.
 */
namespace ElroRia.Data.Models
{
    public class ExportType
    {
        public string Type { get; }
        public bool Inactive { get; }

        public ExportType(string type, bool inactive)
        {
            Type = type;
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
            return isValid;
        }
    }
}
