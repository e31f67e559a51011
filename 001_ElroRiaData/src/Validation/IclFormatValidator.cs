/*
 * Validates the optional AuxOnUs field against a maximum length that depends on the ICL format
 * type. The result comes back as a boolean, with the reason passed through an out parameter.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using System;
using ElroRia.Data.Types;
using MelsaRia.Tools;

namespace ElroRia.Data.Validation
{
    public class IclFormatValidator
    {

        /// <summary>
        /// errorMessage is always assigned, and stays empty on success. A null, empty or whitespace
        /// value passes unless isRequired is true.
        /// </summary>
        public static bool IsValidAuxOnUs(string auxOnUs, out string errorMessage, bool isRequired = false, IclFormatType iclFormatFormatType = IclFormatType.Standard)
        {
            bool pass = true;
            errorMessage = string.Empty;
            try
            {
                // IsNullOrWhiteSpace accepts null, so a null value reaches neither branch's Length
                // check. The non-short-circuit & evaluates both operands, which gives the same
                // result for two booleans.
                if (string.IsNullOrWhiteSpace(auxOnUs) & isRequired)
                {
                    errorMessage = "AuxOnUs is required and cannot be empty.";
                    return false;
                }
                else if (string.IsNullOrWhiteSpace(auxOnUs))
                {
                    return true;
                }

                // Limits are 15 characters for Standard and for any unlisted type, 19 and 20 for
                // the other two. Example: a 17-character value fails Standard but passes both
                // wider formats.
                switch (iclFormatFormatType)
                {
                    case IclFormatType.Standard:
                        if (auxOnUs.Length > 15)
                        {
                            pass = false;
                            errorMessage = "AuxOnUs cannot be longer than 15";
                        }
                        break;
                    case IclFormatType.Wells:
                        if (auxOnUs.Length > 19)
                        {
                            pass = false;
                            errorMessage = "AuxOnUs cannot be longer than 19 for the Wells Icl format.";
                        }
                        break;
                    case IclFormatType.UMB:
                        if (auxOnUs.Length > 20)
                        {
                            pass = false;
                            errorMessage = "AuxOnUs cannot be longer than 20 for the UMB Icl format.";
                        }
                        break;
                    default:
                        if (auxOnUs.Length > 15)
                        {
                            pass = false;
                            errorMessage = "Aux OnUs cannot be longer than 15";
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any exception becomes a failed result carrying the exception's message instead
                // of propagating.
                errorMessage = ex.Message;
                pass = false;
            }
            return pass;
        }


    }
}
