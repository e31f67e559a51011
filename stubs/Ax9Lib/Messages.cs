// Stands in for the native Ax9Lib64.dll: the message texts of its result codes.
using System.Collections.Generic;
using MelsaRia.X9Lib;

namespace Ax9Lib
{
    static class Messages
    {
        static readonly Dictionary<X9Result, string> Texts = new Dictionary<X9Result, string>
        {
            [X9Result.Success] = "Operation completed",
            [X9Result.Error] = "The operation failed; see ax9lib.err in the working directory",
            [X9Result.InvalidArgument] = "An argument is not valid",
            [X9Result.FileOrDirDoesNotExist] = "The file or directory does not exist",
            [X9Result.ItemNotFound] = "The item or field was not found in the file",
            [X9Result.ImageNotFound] = "The image was not found",
            [X9Result.FunctionNotAvailable] = "The function is not available",
            [X9Result.FileAccessError] = "The file can't be accessed",
            [X9Result.CsvSourceFormatError] = "The CSV source is not in X9 CSV format",
            [X9Result.DataProcessingError] = "An error occurred while processing the data",
            [X9Result.InvalidMicr] = "The MICR line has no routing field",
            [X9Result.ERR_A_FILE] = "The input file can't be opened",
            [X9Result.ERR_B_FILE] = "The output file can't be created",
            [X9Result.IOError] = "I/O error or file format problem",
            [X9Result.LicenseRequired] = "A license is required for this function",
            [X9Result.SystemIsNotLicensed] = "This system is not licensed",
            [X9Result.ImageFailsX9ConformanceRule] = "An image does not conform to X9.100-181",
            [X9Result.eX9FileRecordsNotFound] = "No records of that type were found in the file",
            [X9Result.NonConforming] = "Some items do not conform",
            [X9Result.X91_conversion_error_unable_to_balance_but_complete] = "Conversion complete, but the file may not balance",
            [X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed] = "Conversion complete; non-printable data in fields was removed",
            [X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding] = "A value is not legal for the encoding; the file may not conform",
            [X9Result.X91_conversion_error_unable_to_balance_and_incomplete] = "The file does not balance",
            [X9Result.InvalidCharsInSourceFile] = "Invalid characters in the source file",
            [X9Result.WrongFileType] = "The file's encoding or byte order is not the expected one",
        };

        public static string Text(int code) => Texts.TryGetValue((X9Result)code, out var t) ? t : null;
    }
}
