/*
 * Implements the public operations of the X9Lib wrapper, nearly all in one shape. Each calls a
 * Start overload and returns early through Finish if it fails, adjusts the parameter blocks for
 * the operation, and logs them. It then calls one native function inside the OkToAttemptMethod
 * loop, routes any exception through HandleException and ends with Finish. The Start overload
 * chosen decides whether X9Parameters2 and the 3072-character data buffer exist, and operations
 * that return text read szData after the loop. The two Finish flags decide whether a NonConforming
 * or invalid-character result counts as success. A few members skip this pipeline: the license and
 * version queries, the MICR helpers, and the CSV rewrites behind Delete61Items and AddRecord28,
 * which chain other operations and edit CSV text in memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MelsaRia.Internal.Extensions;
using MelsaRia.Internal.Licensing;
using MelsaRia.Tools;
using MelsaRia.X9Lib;
using MelsaRia.X9Lib.AmpCommon;
using MelsaRia.X9Lib.Native;

namespace MelsaRia.X9Lib
{
    public partial class X9Lib : IX9Lib
    {
        #region Implementation of IX9Lib

        /// <summary>
        /// <para>Write a Return File for the items listed in the auxillary file</para>
        /// </summary>
        public X9Result WriteReturn(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence)
        {
            // Calls ax9ReturnList to write a return file for the items listed in auxFileName. The
            // arguments override AuxillaryFile, CreatorRouting, CreatorDate and SequenceNumber for
            // this call only, and the sequence is converted to the 16-byte arSequence field. It
            // uses the plain Start, so no data buffer or X9Parameters2 is built, and Finish keeps
            // NonConforming as a failure.
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                // Finish still runs on a setup failure, so LastResult and LastMessage describe it,
                // for example WorkingDirectoryNotSet.
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                // attempt starts at 0, so the first pass always runs whatever rc holds; later
                // passes happen only for results listed in ResultsToRetry.
                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturn), nameof(oNative.ax9ReturnList)))
                {
                    rc = (X9Result)oNative.ax9ReturnList(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Append937 with auxFileName and the cash letter, bundle and item position. The
        /// position is sent as given, without the positive-number check that WriteReturnItem
        /// applies.
        /// </summary>
        public X9Result Append937(string fileName, string auxFileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.szAuxFileName = auxFileName;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Append937), nameof(oNative.ax9Append937)))
                {
                    rc = (X9Result)oNative.ax9Append937(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Version check used before TestBalance and Balance. A destination Record 61 version above
        /// 1 with a source version of 0 or 1 gives UseSource61InsteadOfDest61, and the same test on
        /// the Record 68 formats gives UseSource68InsteadOfDest68. For example, VersionDestRecord61
        /// 15 with VersionSourceRecord61 0 is rejected, while setting the source to 15 passes. The
        /// destination value is the one remapped by Start.
        /// </summary>
        private X9Result ValidateOnlyNeedSource(X9Parameters param, X9Parameters2 param2)
        {
            var rc = X9Result.Success;
            if (rc == X9Result.Success && param.nVersion61Dest > 1 && param.nVersion61Sour <= 1)
            {
                rc = X9Result.UseSource61InsteadOfDest61;
            }
            if (rc == X9Result.Success && (int)param2.Version68Dest > 1 && (int)param2.Version68Sour <= 1)
            {
                rc = X9Result.UseSource68InsteadOfDest68;
            }
            return rc;
        }

        /// <summary>
        /// Runs the version check from ValidateOnlyNeedSource, then calls ax9TestBalanceFile with
        /// both parameter blocks. Finish forgives NonConforming and invalid-character results, so a
        /// file with those findings still reports Success.
        /// </summary>
        public X9Result TestBalance(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2);
                if (rc == X9Result.Success)
                {
                    rc = ValidateOnlyNeedSource(param, param2);
                }
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(TestBalance), nameof(oNative.ax9TestBalanceFile)))
                {
                    rc = (X9Result)oNative.ax9TestBalanceFile(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Same flow as TestBalance but calls ax9BalanceFile. Delete61Items and AddRecord28 use it
        /// on their rebuilt files through a separate X9Lib instance. After Finish it also gathers
        /// the loaded module names with CurrentModules.
        /// </summary>
        public X9Result Balance(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2);
                if (rc == X9Result.Success)
                {
                    rc = ValidateOnlyNeedSource(param, param2);
                }
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Balance), nameof(oNative.ax9BalanceFile)))
                {
                    rc = (X9Result)oNative.ax9BalanceFile(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            CurrentModules(true);
            return rc;
        }

        /// <summary>
        /// Calls ax9PrintReady with both blocks and the 3072-character buffer, then returns the
        /// text the native side wrote and the nDataLength it reported. If setup fails, both outputs
        /// stay empty.
        /// </summary>
        public X9Result TestPrintReady(string fileName, out string data, out int dataLength)
        {
            var rc = X9Result.Success;
            data = "";
            dataLength = 0;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(TestPrintReady), nameof(oNative.ax9PrintReady)))
                {
                    rc = (X9Result)oNative.ax9PrintReady(fileName, ref param, ref param2);
                }

                // Read whatever the result was, so callers should check the return code before
                // relying on data.
                data = param.szData.ToString();
                dataLength = param.nDataLength;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// A lighter license query: a null flag array gives LicenseRequired, otherwise it returns
        /// the raw mask from GetBits and an expiry text. Whether that text says "Free Version"
        /// depends on the LIC_AX_X9TIFFQUALIFY entry. Unlike GetLicenseInfo(out X9LicenseInfo), it
        /// does not require the LIC_AX_947 entry to be set.
        /// </summary>
        public X9Result GetLicenseInfo(out string sExpDate, out uint nAx9LicenseBits)
        {
            sExpDate = "";
            nAx9LicenseBits = 0;
            var rc = X9Result.Success;
            try
            {
                var nFreeBit = 0;
                var expdate = 0;
                int[] pLicData;
                rc = (X9Result)oNative.ax9GetLicenseInfo(ref expdate, out pLicData);
                if (rc == X9Result.Success && pLicData == null)
                {
                    rc = X9Result.LicenseRequired;
                }

                if (rc == X9Result.Success)
                {
                    nFreeBit = pLicData[(int)LicAxflag.LIC_AX_X9TIFFQUALIFY];
                    nAx9LicenseBits = GetBits(ref pLicData);
                    sExpDate = GetExpirationDesc(expdate, nFreeBit);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Flattens GetLicenseInfo(out X9LicenseInfo) into scalars: the qualifier expiry text, the
        /// TIFF-qualify flag as 0 or 1, and the second library's mask and main flag. spare1 and
        /// spare2 are always returned as 0.
        /// </summary>
        public X9Result GetLicenseEx(out string expirationDate, out int x9TQ, out int amplib, out uint ampLicenseBits, out int spare1, out int spare2)
        {
            expirationDate = "";
            x9TQ = 0;
            ampLicenseBits = 0;
            amplib = 0;
            spare1 = 0;
            spare2 = 0;
            var rc = X9Result.Success;
            try
            {
                rc = GetLicenseInfo(out X9LicenseInfo info);
                if (rc == X9Result.Success)
                {
                    expirationDate = info.QualifierExpirationDate;
                    x9TQ = info.Features.X9TIFFQUALIFY ? 1 : 0;
                    ampLicenseBits = info.AmpLibFeatures.Bits;
                    amplib = info.AmpLibFeatures.AmpLib ? 1 : 0;
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Returns IsTemporary, ExpirationDate and the 32 Auth flags from GetLicenseInfo(out
        /// X9LicenseInfo). On failure isTemporary stays true and auth stays all false.
        /// </summary>
        public X9Result GetLicenseInfo(out bool isTemporary, out string sExpDate, out bool[] auth)
        {
            auth = new bool[32];
            sExpDate = "";
            isTemporary = true;
            var rc = X9Result.Success;
            try
            {
                X9LicenseInfo info = new X9LicenseInfo();
                rc = GetLicenseInfo(out info);
                if (rc == X9Result.Success)
                {
                    isTemporary = info.IsTemporary;
                    sExpDate = info.ExpirationDate;
                    info.Features.Auth.CopyTo(auth, 0);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Return the message text for a result code.
        /// </summary>
        public X9Result GetMessage(X9Result result, out string message)
        {
            // Asks the native library for the text of a code, using its own parameter block with
            // the callback cleared and a 3072-character buffer, so it needs neither Start nor a
            // working folder. If the native call fails or throws, a built-in text is used for the
            // codes this wrapper adds, and any other code falls back to its enum name passed
            // through InsertSpacesBeforeCaps.
            message = "";
            var rc = X9Result.Success;
            // Captured first, so the ExceptionError check below sees the LastResult set by
            // HandleException before this call.
            var lastResult = LastResult;
            X9Parameters param = new X9Parameters();
            axString.InitStr(3072, ref param.szData, out StringBuilder outParm);
            param.nDataLength = 3072;
            param.callback = null;
            try
            {
                rc = (X9Result)oNative.ax9MessageText((int)result, ref param);
            }
            catch
            {
                rc = X9Result.ExceptionError;
            }

            if (rc == X9Result.Success)
            {
                message = param.szData;
            }

            if (rc != X9Result.Success)
            {
                switch (result)
                {
                    case X9Result.NotImplemented:
                        message = "Not Implemented";
                        break;
                    case X9Result.ExceptionError:
                        message = "Internal Error";
                        break;
                    case X9Result.InputDataTooLong:
                        message = "Length of input data is too big";
                        break;
                    case X9Result.ReturnReasonTooLong:
                        message = "Length of return reason can be larger than 1";
                        break;
                    case X9Result.ReturnReasonInvalid:
                        message = "Return reason must be 1 char";
                        break;
                    case X9Result.WorkingDirectoryNotSet:
                        message = "WorkingDirectory property is not set";
                        break;
                    case X9Result.AuxillaryFileNotSet:
                        message = "AuxillaryFile property is not set";
                        break;
                    case X9Result.MissingAx9LibDLL:
                        message = "Cannot find Ax9Lib.dll or Ax9Lib64.dll in path";
                        break;
                    case X9Result.UseSource61InsteadOfDest61:
                        message = "Use VersionSourceRecord61 instead of VersionDestRecord61";
                        break;
                    case X9Result.UseSource68InsteadOfDest68:
                        message = "Use VersionSourceRecord68 instead of VersionDestRecord68";
                        break;
                    default:
                        message = result.ToString().InsertSpacesBeforeCaps();
                        break;
                }
            }

            // Exception details are appended only when this result is the ExceptionError already
            // recorded in LastResult. Missing-DLL codes always get the stored exception text
            // appended.
            if (result == X9Result.ExceptionError && lastResult == X9Result.ExceptionError)
            {
                message = message + ". " + ExceptionMessage;
            }
            if (result == X9Result.MissingAx9LibDLL || result == X9Result.MissingDll)
            {
                message = message + ". " + ExceptionMessage;
            }
            return rc;
        }

        /// <summary>
        /// Returns the raw flag entries for the 947 license and speed classes 3, 4 and 5, read
        /// straight from the native array. The expiry text uses the 947 entry as its free-version
        /// test, so a zero entry with no expiry reads "Free Version".
        /// </summary>
        public X9Result GetLicense(out string expirationDate, out int x937, out int speed3, out int speed4, out int speed5)
        {
            expirationDate = "";
            x937 = 0;
            speed3 = 0;
            speed4 = 0;
            speed5 = 0;
            var rc = X9Result.Success;
            try
            {
                int[] pLicData;
                var expdate = 0;
                rc = (X9Result)oNative.ax9GetLicenseInfo(ref expdate, out pLicData);
                if (rc == X9Result.Success)
                {
                    x937 = pLicData[(int)LicAxflag.LIC_AX_947];
                    speed3 = pLicData[(int)LicAxflag.LIC_AX_SPEED3];
                    speed4 = pLicData[(int)LicAxflag.LIC_AX_SPEED4];
                    speed5 = pLicData[(int)LicAxflag.LIC_AX_SPEED5];
                    expirationDate = GetExpirationDesc(expdate, x937);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Rewrites the 937 file through ax9Read937Write937 with fixed settings, whatever the
        /// properties say: destination Record 61 version 15, non-ABA handling, repair, image-size
        /// and bundle limits all off or 0, and image conversion off. The conversions are fixed to
        /// EBCDIC text with the byte orders set below.
        /// </summary>
        public X9Result ConvertToUCD(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Overrides the version Start copied from VersionDestRecord61, so StartParam2's
                // totaling choice was made for the original value.
                param.nVersion61Dest = 15;
                param.bNonABAtoCredit = false;
                param.nRepairThreshold = 0;
                param.nMaxImageSize = 0;
                param.nMaxBundleItems = 0;
                param.bRepairImages = false;
                param.bConvertImages = false;
                X9Conversions conversions = new X9Conversions
                {
                    convertTiffToByte = X9ByteOrder.Intel,
                    convertToByte = X9ByteOrder.Motorola,
                    convertToChar = X9CharType.Ebcdic
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToUCD), nameof(oNative.ax9Read937Write937)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Counterpart of ConvertToUCD: source version 15, destination version 1, limits set to 0,
        /// and the same fixed conversions. bRepairImages keeps the RepairImages property, and image
        /// conversion stays at the parameter default.
        /// </summary>
        public X9Result ConvertFromUCD(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nVersion61Sour = 15;
                param.nVersion61Dest = 1;
                param.bNonABAtoCredit = false;
                param.nRepairThreshold = 0;
                param.nMaxImageSize = 0;
                param.nMaxBundleItems = 0;
                X9Conversions conversions = new X9Conversions
                {
                    convertTiffToByte = X9ByteOrder.Intel,
                    convertToByte = X9ByteOrder.Motorola,
                    convertToChar = X9CharType.Ebcdic
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFromUCD), nameof(oNative.ax9Read937Write937)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Writes a return for one item through ax9ReturnItem. Checks run in order: the working
        /// folder, a return code of exactly one character, then positive cash letter, bundle and
        /// item numbers. Each failure ends through Finish with its own code. The code travels in
        /// szData with nDataLength 1.
        /// </summary>
        public X9Result WriteReturnItem(string fileName, string creatorRouting, string creatorDate, string returnCode, int cashLetter, int bundle, int item, string sequence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(returnCode, out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Runs after Start has already placed returnCode in the buffer; a rejected code
                // never reaches the native call.
                rc = ValidateReturnReason(fileName, returnCode);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Rejects zero or negative positions as ItemNotFound before any native work.
                rc = ValidateItemInput(fileName, cashLetter, bundle, item);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Sets szAuxFileName up as a 304-character buffer for the native call.
                axString.InitStr(304, ref param.szAuxFileName, out StringBuilder outAux);
                param.nDataLength = 1;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnItem), nameof(oNative.ax9ReturnItem)))
                {
                    rc = (X9Result)oNative.ax9ReturnItem(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// CSV export through ax9Read937WriteCsv, with ReplaceNullsWithSpace forced to 1 for this
        /// call and the TIFF output type left at its X9Parameters default.
        /// </summary>
        public X9Result ConvertToCsvBlob(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param2.ReplaceNullsWithSpace = 1;

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToCsvBlob), nameof(oNative.ax9Read937WriteCsv)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteCsv(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Fixed-length text export, type 1, through ax9Read937WriteFixedLengthText.
        /// DestinationDescription is preloaded into szData and its length is sent as nDataLength.
        /// </summary>
        public X9Result ConvertToCatalyst(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                // Must be set before Start because StartParam2 copies it into X9Parameters2; the
                // property keeps this value after the call.
                FixedLengthTextFileType = 1;
                rc = Start(DestinationDescription, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Replaces the 3072 set by Start with the real description length, for example 12
                // for a 12-character description.
                param.nDataLength = DestinationDescription.Length;

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToCatalyst), nameof(oNative.ax9Read937WriteFixedLengthText)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteFixedLengthText(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Same as ConvertToCatalyst but with fixed-length type 2; DestinationDescription again
        /// supplies the buffer contents and length.
        /// </summary>
        public X9Result ConvertToFRB(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                FixedLengthTextFileType = 2;
                rc = Start(DestinationDescription, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nDataLength = DestinationDescription.Length;

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToFRB), nameof(oNative.ax9Read937WriteFixedLengthText)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteFixedLengthText(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937WriteNsfBlob with the plain parameter block, so no buffer or
        /// X9Parameters2 is built.
        /// </summary>
        public X9Result ConvertToNsfBlob(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToNsfBlob), nameof(oNative.ax9Read937WriteNsfBlob)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteNsfBlob(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Main 937 rewrite through ax9Read937Write937. Credit images are checked first, and a
        /// failure there returns without Start or Finish, so LastResult is not updated for it. The
        /// caller's encoding, byte orders and image flags go into the call, and
        /// ReplaceNullsWithSpace is forced to 1.
        /// </summary>
        public X9Result ConvertFrom937(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                // Copies or creates the credit front and back images in WorkingDirectory when the
                // destination Record 61 version or AddCreditImageRecordsWithNoImages needs them.
                rc = VerifyCreditImagesExistIfRequired();
                if (rc != X9Result.Success)
                {
                    return rc;
                }

                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;
                param2.ReplaceNullsWithSpace = 1;
                X9Conversions conversions = new X9Conversions
                {
                    convertTiffToByte = tifByteOrder,
                    convertToByte = srcByteOrder,
                    convertToChar = srcEncoding
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFrom937), nameof(oNative.ax9Read937Write937)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            // NonConforming and invalid-character results are forgiven here, so a rewrite that
            // only produced such findings reports Success.
            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937Write180 with the caller's nonABAtoCredit flag and the 3072-character
        /// buffer; no X9Parameters2 is built.
        /// </summary>
        public X9Result ConvertTo180(string fileName, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bNonABAtoCredit = nonABAtoCredit;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertTo180), nameof(oNative.ax9Read937Write180)))
                {
                    rc = (X9Result)oNative.ax9Read937Write180(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Builds a 937 file from CSV through ax9ReadCsvWrite937, with the caller's encoding and
        /// byte orders in X9Conversions. Delete61Items and AddRecord28 use it to rebuild their
        /// edited CSV files.
        /// </summary>
        public X9Result ConvertFromCsv(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Set after Start, which resets it, so the per-input log keeps the .csv extension
                // in its name.
                KeepExtensionForLog = true;
                X9Conversions conversions = new X9Conversions
                {
                    convertTiffToByte = tifByteOrder,
                    convertToByte = srcByteOrder,
                    convertToChar = srcEncoding
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFromCsv), nameof(oNative.ax9ReadCsvWrite937)))
                {
                    rc = (X9Result)oNative.ax9ReadCsvWrite937(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// CSV export like ConvertToCsvBlob but with SingleImageTiff output. Delete61Items and
        /// AddRecord28 use it to get an editable CSV copy of a 937 file.
        /// </summary>
        public X9Result ConvertToCsvSit(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.eTiffOutput = X9TiffType.SingleImageTiff;
                param2.ReplaceNullsWithSpace = 1;

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToCsvSit), nameof(oNative.ax9Read937WriteCsv)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteCsv(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9SplitBundle with the buffer-backed parameter block; Finish keeps NonConforming
        /// as a failure.
        /// </summary>
        public X9Result Split(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Split), nameof(oNative.ax9SplitBundle)))
                {
                    rc = (X9Result)oNative.ax9SplitBundle(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9SplitCashLetter with the buffer-backed parameter block; Finish keeps
        /// NonConforming as a failure.
        /// </summary>
        public X9Result SplitCashLetter(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SplitCashLetter), nameof(oNative.ax9SplitCashLetter)))
                {
                    rc = (X9Result)oNative.ax9SplitCashLetter(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Merge with the buffer-backed parameter block. Unlike the splits, Finish
        /// forgives NonConforming and invalid-character results.
        /// </summary>
        public X9Result Merge(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Merge), nameof(oNative.ax9Merge)))
                {
                    rc = (X9Result)oNative.ax9Merge(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Passes auxFileName in place of AuxillaryFile to ax9CopyList.
        /// </summary>
        public X9Result ListCopy(string fileName, string auxFileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ListCopy), nameof(oNative.ax9CopyList)))
                {
                    rc = (X9Result)oNative.ax9CopyList(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9CopyItem with the cash letter, bundle and item position; szAuxFileName is set
        /// up as a 304-character buffer before the call.
        /// </summary>
        public X9Result ItemCopy(string fileName, string auxFileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                axString.InitStr(304, ref param.szAuxFileName, out StringBuilder outAux);

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ItemCopy), nameof(oNative.ax9CopyItem)))
                {
                    rc = (X9Result)oNative.ax9CopyItem(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Passes auxFileName in place of AuxillaryFile to ax9DeleteList.
        /// </summary>
        public X9Result ListDelete(string fileName, string auxFileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ListDelete), nameof(oNative.ax9DeleteList)))
                {
                    rc = (X9Result)oNative.ax9DeleteList(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9DeleteItem with the cash letter, bundle and item position; szAuxFileName is set
        /// up as a 304-character buffer before the call.
        /// </summary>
        public X9Result ItemDelete(string fileName, string auxFileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                axString.InitStr(304, ref param.szAuxFileName, out StringBuilder outAux);

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ItemDelete), nameof(oNative.ax9DeleteItem)))
                {
                    rc = (X9Result)oNative.ax9DeleteItem(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9AppendCsv with auxFileName and the cash letter, bundle and item position.
        /// </summary>
        public X9Result AppendCsv(string fileName, string auxFileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(AppendCsv), nameof(oNative.ax9AppendCsv)))
                {
                    rc = (X9Result)oNative.ax9AppendCsv(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9PrependCsv with auxFileName and the cash letter, bundle and item position.
        /// </summary>
        public X9Result PrependCsv(string fileName, string auxFileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(PrependCsv), nameof(oNative.ax9PrependCsv)))
                {
                    rc = (X9Result)oNative.ax9PrependCsv(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Prepend937 with auxFileName and the cash letter, bundle and item position.
        /// </summary>
        public X9Result Prepend937(string fileName, string auxFileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Prepend937), nameof(oNative.ax9Prepend937)))
                {
                    rc = (X9Result)oNative.ax9Prepend937(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Reads one field at the position given by cash letter, bundle, item, record type, field
        /// number and occurrence. The value comes back in szData, and Finish forgives NonConforming
        /// and invalid-character results.
        /// </summary>
        public X9Result GetField(string fileName, int cashLetter, int bundle, int item, int record, int field, int occurrence, out string data)
        {
            var rc = X9Result.Success;
            data = "";
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.nRecord = record;
                param.nField = field;
                // An occurrence of 0 or below is read as 1, so callers can pass 0 to mean the
                // first occurrence.
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(GetField), nameof(oNative.ax9GetField)))
                {
                    rc = (X9Result)oNative.ax9GetField(fileName, ref param, ref param2);
                }

                data = param.szData.ToString();
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Writes data into the field at the same position scheme as GetField, with occurrence 0 or
        /// below read as 1. data is preloaded into szData.
        /// </summary>
        public X9Result SetField(string fileName, int cashLetter, int bundle, int item, int record, int field, int occurrence, string data)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(data, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Replaces the 3072 set by Start with the data length, so "ABC" is sent with
                // length 3.
                param.nDataLength = data.Length;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.nRecord = record;
                param.nField = field;
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SetField), nameof(oNative.ax9SetField)))
                {
                    rc = (X9Result)oNative.ax9SetField(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Passes auxFileName to ax9SelectList937.
        /// </summary>
        public X9Result SelectList937(string fileName, string auxFileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SelectList937), nameof(oNative.ax9SelectList937)))
                {
                    rc = (X9Result)oNative.ax9SelectList937(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9SelectItem937 with the item position and a 304-character szAuxFileName buffer.
        /// </summary>
        public X9Result SelectItem937(string fileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                axString.InitStr(304, ref param.szAuxFileName, out StringBuilder outAux);

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SelectItem937), nameof(oNative.ax9SelectItem937)))
                {
                    rc = (X9Result)oNative.ax9SelectItem937(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// CSV counterpart of SelectItem937, calling ax9SelectItemCsv with the same position and
        /// buffer set-up.
        /// </summary>
        public X9Result SelectItemCsv(string fileName, int cashLetter, int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                axString.InitStr(304, ref param.szAuxFileName, out StringBuilder outAux);

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SelectItemCsv), nameof(oNative.ax9SelectItemCsv)))
                {
                    rc = (X9Result)oNative.ax9SelectItemCsv(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// CSV counterpart of SelectList937, passing auxFileName to ax9SelectListCsv.
        /// </summary>
        public X9Result SelectListCsv(string fileName, string auxFileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SelectListCsv), nameof(oNative.ax9SelectListCsv)))
                {
                    rc = (X9Result)oNative.ax9SelectListCsv(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// nFileSet tells ax9Sort which file set to work on.
        /// </summary>
        public X9Result Sort(string fileName, int fileSetIndex)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nFileSet = fileSetIndex;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Sort), nameof(oNative.ax9Sort)))
                {
                    rc = (X9Result)oNative.ax9Sort(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Checks fileName against the history file histName through ax9DupFileTest; the report
        /// text comes back in szData.
        /// </summary>
        public X9Result TestDup(string fileName, string histName, out string data)
        {
            var rc = X9Result.Success;
            data = "";
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(TestDup), nameof(oNative.ax9DupFileTest)))
                {
                    rc = (X9Result)oNative.ax9DupFileTest(fileName, histName, ref param);
                }

                data = param.szData.ToString();
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Same as TestDup but calls ax9DupFileTestAdd.
        /// </summary>
        public X9Result TestAddDup(string fileName, string histName, out string data)
        {
            var rc = X9Result.Success;
            data = "";
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(TestAddDup), nameof(oNative.ax9DupFileTestAdd)))
                {
                    rc = (X9Result)oNative.ax9DupFileTestAdd(fileName, histName, ref param);
                }

                data = param.szData.ToString();
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9CutterSortEx with both blocks and the nUp value.
        /// </summary>
        public X9Result CutterSort(string fileName, int nUp)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                // X9Parameters2 is built straight after the plain Start, before its result is
                // checked.
                StartParam2(param.nVersion61Dest, out X9Parameters2 param2);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nUp = nUp;

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(CutterSort), nameof(oNative.ax9CutterSortEx)))
                {
                    rc = (X9Result)oNative.ax9CutterSortEx(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937WriteNsfSit with the buffer-backed parameter block.
        /// </summary>
        public X9Result ConvertToNsfSit(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToNsfSit), nameof(oNative.ax9Read937WriteNsfSit)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteNsfSit(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937WriteNsfMit with the buffer-backed parameter block.
        /// </summary>
        public X9Result ConvertToNsfMit(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToNsfMit), nameof(oNative.ax9Read937WriteNsfMit)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteNsfMit(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Builds a 937 file from NSF input through ax9ReadNsfSitWrite937. The arguments replace
        /// the property values for destination routing, creator routing, sequence and federal
        /// format. The caller picks the encoding and data byte order, while the TIFF byte order is
        /// fixed.
        /// </summary>
        public X9Result ConvertFromNsf(string fileName, string destinationRouting, string creatorRouting, string sequence, bool fed, X9CharType srcEncoding, X9ByteOrder srcByteOrder)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szDestinationRouting = destinationRouting;
                param.szCreatorRouting = creatorRouting;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                param.bFed = fed;
                X9Conversions conversions = new X9Conversions
                {
                    convertTiffToByte = X9ByteOrder.Intel,
                    convertToByte = srcByteOrder,
                    convertToChar = srcEncoding
                };

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFromNsf), nameof(oNative.ax9ReadNsfSitWrite937)))
                {
                    rc = (X9Result)oNative.ax9ReadNsfSitWrite937(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Calls ax9TemplateEx with data preloaded and its length sent, the routing pair, a full
        /// field position and the file-set index.
        /// </summary>
        public X9Result Template(string fileName, string destinationRouting, string creatorRouting, int cashLetter, int bundle, int item, int record, int field, string data, int fileSetIndex)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(data, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nDataLength = data.Length;
                param.szDestinationRouting = destinationRouting;
                param.szCreatorRouting = creatorRouting;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.nRecord = record;
                param.nField = field;
                param.nFileSet = fileSetIndex;
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                // The template file name passed to the native call is an empty string.
                var templateFileName = "";
                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Template), nameof(oNative.ax9TemplateEx)))
                {
                    rc = (X9Result)oNative.ax9TemplateEx(fileName, templateFileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Sets one record type and field through ax9SetAll with data preloaded and its length
        /// sent. No item position is set, so those fields keep their X9Parameters defaults.
        /// </summary>
        public X9Result SetAllFields(string fileName, int record, int field, string data)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(data, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nDataLength = data.Length;
                param.nRecord = record;
                param.nField = field;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SetAllFields), nameof(oNative.ax9SetAll)))
                {
                    rc = (X9Result)oNative.ax9SetAll(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Calls ax9FindPick with auxFileName in place of AuxillaryFile and a record, field and
        /// occurrence, where an occurrence of 0 or below becomes 1.
        /// </summary>
        public X9Result FindPick(string fileName, string auxFileName, int record, int field, int occurrence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nRecord = record;
                param.nField = field;
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(FindPick), nameof(oNative.ax9FindPick)))
                {
                    rc = (X9Result)oNative.ax9FindPick(fileName, ref param, ref param2);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Like WriteReturn, but also sends a record, field and occurrence to ax9ReturnFindList,
        /// with an occurrence of 0 or below read as 1.
        /// </summary>
        public X9Result WriteReturnFindList(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence, int record, int field, int occurrence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                param.nRecord = record;
                param.nField = field;
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnFindList), nameof(oNative.ax9ReturnFindList)))
                {
                    rc = (X9Result)oNative.ax9ReturnFindList(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Same shape as TestPrintReady but calls ax9ExchangeReady. The text and reported length
        /// are returned whatever the result.
        /// </summary>
        public X9Result TestExchangeReady(string fileName, out string data, out int dataLength)
        {
            var rc = X9Result.Success;
            data = "";
            dataLength = 0;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(TestExchangeReady), nameof(oNative.ax9ExchangeReady)))
                {
                    rc = (X9Result)oNative.ax9ExchangeReady(fileName, ref param, ref param2);
                }

                data = param.szData.ToString();
                dataLength = param.nDataLength;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Passes the verify mode as an int and the processes count straight to
        /// ax9Verify937WriteNsfBlob.
        /// </summary>
        public X9Result Verify937ToNsfBlob(string fileName, X9VerifyMode mode, int processes)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Verify937ToNsfBlob), nameof(oNative.ax9Verify937WriteNsfBlob)))
                {
                    rc = (X9Result)oNative.ax9Verify937WriteNsfBlob(fileName, (int)mode, processes, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Forces source Record 61 version 1 and destination version 0 whatever the properties say,
        /// then calls ax9Read937Write937MergeCL with the caller's conversions and image flags.
        /// Finish forgives NonConforming and invalid-character results.
        /// </summary>
        public X9Result MergeCashLetters(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;
                // Set after Start, so StartParam2 had already chosen the credit totaling schemes
                // from the property value.
                param.nVersion61Sour = 1;
                param.nVersion61Dest = 0;
                X9Conversions conversions = new X9Conversions
                {
                    convertToChar = srcEncoding,
                    convertToByte = srcByteOrder,
                    convertTiffToByte = tifByteOrder
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(MergeCashLetters), nameof(oNative.ax9Read937Write937MergeCL)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937MergeCL(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Same as MergeCashLetters but calls ax9Read937Write937MergeBU.
        /// </summary>
        public X9Result MergeBundles(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;
                param.nVersion61Sour = 1;
                param.nVersion61Dest = 0;
                X9Conversions conversions = new X9Conversions
                {
                    convertToChar = srcEncoding,
                    convertToByte = srcByteOrder,
                    convertTiffToByte = tifByteOrder
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(MergeBundles), nameof(oNative.ax9Read937Write937MergeBU)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937MergeBU(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937Write937LimitBU with MaxBundleItems from Start. Unlike the merges, it
        /// fills in missing conversion settings by probing the file through GetConversions.
        /// </summary>
        public X9Result LimitBundles(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;
                // GetConversions may call GetFileType, which runs its own Start and Finish and
                // updates VersionSourceRecord61. param is already built, so this call does not see
                // that update.
                GetConversions(fileName, srcEncoding, srcByteOrder, tifByteOrder, out X9Conversions conversions);

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(LimitBundles), nameof(oNative.ax9Read937Write937LimitBU)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937LimitBU(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// When the encoding or the data byte order is left at its default, the file is probed with
        /// GetFileType. Each unset setting then takes the detected value, and settings the caller
        /// gave are kept. For example, srcEncoding Ebcdic with a default srcByteOrder keeps Ebcdic
        /// and takes the detected byte order. When both are given, no probe happens and
        /// tifByteOrder is used as passed.
        /// </summary>
        private X9Result GetConversions(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder, out X9Conversions conversions)
        {
            var rc = X9Result.Success;
            conversions = new X9Conversions();
            if (srcEncoding == default(X9CharType) || srcByteOrder == default(X9ByteOrder))
            {
                rc = GetFileType(fileName, out X9CharType encoding, out X9ByteOrder byteOrder, out X9ByteOrder tiffByteOrder);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                conversions.convertToChar = srcEncoding == default(X9CharType) ? encoding : srcEncoding;
                conversions.convertToByte = srcByteOrder == default(X9ByteOrder) ? byteOrder : srcByteOrder;
                conversions.convertTiffToByte = tifByteOrder == default(X9ByteOrder) ? tiffByteOrder : tifByteOrder;
            }
            else
            {
                conversions.convertToChar = srcEncoding;
                conversions.convertToByte = srcByteOrder;
                conversions.convertTiffToByte = tifByteOrder;
            }
            return rc;
        }

        /// <summary>
        /// Forces source Record 61 version 1 and destination version 0, then calls ax9MergeFiles
        /// with the caller's image flags. Finish forgives NonConforming and invalid-character
        /// results.
        /// </summary>
        public X9Result MergeFiles(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, bool convertImages, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;
                param.nVersion61Sour = 1;
                param.nVersion61Dest = 0;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(MergeFiles), nameof(oNative.ax9MergeFiles)))
                {
                    rc = (X9Result)oNative.ax9MergeFiles(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// Same as the other MergeFiles overload, except that VersionSourceRecord61 and
        /// VersionDestRecord61 are sent as set.
        /// </summary>
        public X9Result MergeFiles(string fileName, bool convertImages, bool nonABAtoCredit)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(MergeFiles), nameof(oNative.ax9MergeFiles)))
                {
                    rc = (X9Result)oNative.ax9MergeFiles(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// <para>Convert a 937 file using the given input data and return the output data.</para>
        /// </summary>
        /// <param name="fileName">Source data to convert from.</param>
        /// <returns></returns>
        public X9Result ConvertFrom937Ex(string fileName, X9CharType srcEncoding, X9ByteOrder srcByteOrder, X9ByteOrder tifByteOrder, bool convertImages, bool nonABAtoCredit,string inputData, out string outputData, out int outputDataLength)
        {
            // Same as ConvertFrom937, including the credit-image check and ReplaceNullsWithSpace
            // 1. In addition, inputData is preloaded into szData, and the buffer contents and
            // nDataLength are returned after the loop.
            var rc = X9Result.Success;
            outputData = "";
            outputDataLength = 0;
            try
            {
                rc = VerifyCreditImagesExistIfRequired();
                if (rc != X9Result.Success)
                {
                    return rc;
                }

                rc = Start(inputData, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bConvertImages = convertImages;
                param.bNonABAtoCredit = nonABAtoCredit;
                param2.ReplaceNullsWithSpace = 1;
                X9Conversions conversions = new X9Conversions
                {
                    convertToChar = srcEncoding,
                    convertToByte = srcByteOrder,
                    convertTiffToByte = tifByteOrder
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFrom937Ex), nameof(oNative.ax9Read937Write937)))
                {
                    rc = (X9Result)oNative.ax9Read937Write937(fileName, ref param, ref param2, ref conversions);
                }

                outputData = param.szData;
                outputDataLength = param.nDataLength;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            Finish(fileName, ref rc, true, true);
            return rc;
        }
        #endregion

        /// <summary>
        /// <para>Deprecated, does nothing</para>
        /// </summary>
        /// <returns></returns>
        public X9Result StartProgressDialog(IntPtr hWnd, int hst, string strTitle)
        {
            // The dialog is driven by ShowProgressDialog and DefaultProgressCallback instead.
            return X9Result.Success;
        }

        /// <summary>
        /// <para>Deprecated, does nothing</para>
        /// </summary>
        /// <returns></returns>
        public X9Result StopProgressDialog()
        {
            // Closing is handled by Finish, which disposes any FormProgress.
            return X9Result.Success;
        }

        /// <summary>
        /// <para>sort bofd sections of input file using a notification specifying the File set</para>
        /// </summary>
        /// <param name="fileName">source data to sort</param>
        /// <param name="fileSetIndex">which file set to sort</param>
        /// <param name="auxFileName">if not an empty string, produce a list with the sorting element</param>
        /// <returns></returns>
        public X9Result SortBofd(string fileName, int fileSetIndex, string auxFileName)
        {
            // Calls ax9SortBofd with the file set and auxFileName. Finish forgives NonConforming
            // and invalid-character results.
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nFileSet = fileSetIndex;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SortBofd), nameof(oNative.ax9SortBofd)))
                {
                    rc = (X9Result)oNative.ax9SortBofd(fileName, ref param);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            // NOTE: Non-Conforming in concequence of using 9187 instead of 195 (real xchg usage) when ret rec counts generated
            Finish(fileName, ref rc, true, true);
            return rc;
        }


        /// <summary>
        /// <para>sort bofd sections of input file using a notification specifying the File set</para>
        /// </summary>
        /// <param name="fileName">source data to sort</param>
        /// <param name="fileSetIndex">which file set to sort</param>
        /// <param name="auxFileName">if not an empty string, produce a list with the sorting element</param>
        /// <returns></returns>
        public X9Result SortBofdAccount(string fileName, int fileSetIndex, string auxFileName)
        {
            // Like SortBofd but with X9Parameters2 and the data buffer. nPayorBofdOverride is 8
            // when SortAddendumRecordUsage is Default or First and 2 otherwise, and
            // ReplaceNullsWithSpace is forced to 1.
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nFileSet = fileSetIndex;
                param2.nPayorBofdOverride = (SortAddendumRecordUsage == AddendumUsage.Default || SortAddendumRecordUsage == AddendumUsage.First) ? 8 : 2;
                param2.ReplaceNullsWithSpace = 1;

                LogX9Parameters(fileName, param, param2);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SortBofdAccount), nameof(oNative.ax9SortBofdAccount)))
                {
                    rc = (X9Result)oNative.ax9SortBofdAccount(fileName, ref param, ref param2);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            // NOTE: Non-Conforming in concequence of using 9187 instead of 195 (real xchg usage) when ret rec counts generated
            Finish(fileName, ref rc, true, true);
            return rc;
        }

        /// <summary>
        /// return current AX9LIB verion text string of the form 4.0.24.0
        /// </summary>
        /// <returns></returns>
        public X9Result GetVersion(out string strVersion, out int major1, out int major2, out int minor1, out int minor2)
        {
            // Reads the native DLL's file version parts without Start, so no working folder is
            // needed; VersionText formats these parts.
            strVersion = "";
            major1 = 0;
            major2 = 0;
            minor1 = 0;
            minor2 = 0;

            var rc = X9Result.Success;
            try
            {

                rc = (X9Result)oNative.ax9GetFileVersion(ref strVersion, ref major1, ref major2, ref minor1, ref minor2);
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Returns the same values as GetVersion.
        /// </summary>
        public X9Result GetCOMVersion(out string strVersion, out int major1, out int major2, out int minor1, out int minor2)
        {
            return GetVersion(out strVersion, out major1, out major2, out minor1, out minor2);
        }

        /// <summary>
        /// Reads the second native library's file version through ax9GetAmplibFileVersionInfo,
        /// without Start.
        /// </summary>
        public X9Result GetAmpLibVersion(out string strVersion, out int major1, out int major2, out int minor1, out int minor2)
        {
            strVersion = "";
            major1 = 0;
            major2 = 0;
            minor1 = 0;
            minor2 = 0;

            var rc = X9Result.Success;
            try
            {

                rc = (X9Result)oNative.ax9GetAmplibFileVersionInfo(ref strVersion, ref major1, ref major2, ref minor1, ref minor2);
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            return rc;
        }

        ///<summary>
        ///create a pick list of the items which are not correctable
        ///</summary>
        public X9Result CreateNotCorrectableList(string fileName)
        {
            // Calls ax9NotCorrectablePickList with the buffer-backed parameter block.
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(CreateNotCorrectableList), nameof(oNative.ax9NotCorrectablePickList)))
                {
                    rc = (X9Result)oNative.ax9NotCorrectablePickList(fileName, ref param);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }


        ///<summary>
        ///Create a pick list of the items which are not correctable for the given correction type
        ///</summary>
        public X9Result CreateNotCorrectableListEx(string fileName, X9CorrectType correctType)
        {
            // Like CreateNotCorrectableList, but passes correctType to ax9NotCorrectablePickListEx
            // as an int.
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(CreateNotCorrectableListEx), nameof(oNative.ax9NotCorrectablePickListEx)))
                {
                    rc = (X9Result)oNative.ax9NotCorrectablePickListEx(fileName, ref param, (int)correctType);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937WriteSOP with the plain parameter block.
        /// </summary>
        public X9Result ConvertToSOP(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToSOP), nameof(oNative.ax9Read937WriteSOP)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteSOP(fileName, ref param);
                }

            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }

            Finish(fileName, ref rc, false, false);

            return rc;

        }

        /// <summary>
        /// <para>test exchange readiness with fixed debug parameters</para>
        /// </summary>
        public X9Result TestDebug(string fileName, out string textResult, out int length)
        {
            // Calls ax9ExchangeReadyEx once, without the retry loop. The exchange limits are fixed
            // in code, and only AnalysisFile comes from the properties. The report text and length
            // come back from the buffer.
            textResult = "";
            length = 0;

            var rc = X9Result.Success;
            try
            {
                var nUsageMask = 0x01000000;
                var nUsageMaskIqa = 0;
                var nPicksIn = 0;
                var nTestUsageMask = nUsageMask;
                var nIrdMicrMatchOnly = 0;

                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                X9ExchangeParameters exchangeParams = new X9ExchangeParameters
                {
                    dblMinWidth = 4.2,
                    dblMinHeight = 2.28,
                    dblMaxWidth = 9.4,
                    dblMaxHeight = 4.52,
                    nFrontCompressedMinSize = 414,
                    nFrontCompressedMaxSize = 130000,
                    nBackCompressedMinSize = 414,
                    nBackCompressedMaxSize = 130000,
                    dblFrontMinDark = 21,
                    dblFrontMaxDark = 39,
                    dblBackMinDark = 0,
                    dblBackMaxDark = 39,
                    dblFrontBackDiffMaxWidth = 0.5,
                    dblFrontBackDiffMaxHeight = 0.6,
                    nRouteMinConfidence = 94,
                    nAmountMinConfidence = 0,
                    nAccountMinConfidence = 94,
                    nCheckMinConfidence = 94,
                    eShouldBeByte = X9ByteOrder.Intel,
                    eShouldBeChar = X9CharType.Ebcdic,
                    dblFrontCornerUpperLeft = 1,
                    dblFrontCornerLowerLeft = 1,
                    dblFrontCornerUpperRight = 1,
                    dblFrontCornerLowerRight = 1,
                    dblBackCornerUpperLeft = 1,
                    dblBackCornerLowerLeft = 1,
                    dblBackCornerUpperRight = 1,
                    dblBackCornerLowerRight = 1,
                    dblFrontSkew = 10,
                    dblBackSkew = 10,
                    nFrontSpotSizeWidth = 3,
                    nFrontSpotSizeHeight = 3,
                    nFrontSpotsPerInch = 500,
                    nBackSpotSizeWidth = 3,
                    nBackSpotSizeHeight = 3,
                    nBackSpotsPerInch = 500
                };
                // AnalysisFile is read through Length, so it must be a string; the constructor
                // sets it to empty.
                if (AnalysisFile.Length > 0)
                {
                    exchangeParams.szAnalysisFileName = AnalysisFile;
                }

                exchangeParams.nUsageMask = nTestUsageMask;
                exchangeParams.nUsageMaskIqa = nUsageMaskIqa;

                exchangeParams.nTestDecompression = 0; //boolean
                // With the first mask, 0x01000000 AND 0x400000 is 0, so this branch does not run.
                // The later assignments send mask 0x01400000, which includes the
                // ax9ExchangeNotDecomp bit, and set nTestDecompression to 1.
                if ((nTestUsageMask & ax9ExchangeNotDecomp) > 0)
                {
                    exchangeParams.nTestDecompression = 1; // true do not decompress
                }

                exchangeParams.nPickCount = nPicksIn;
                nIrdMicrMatchOnly = 0;
                exchangeParams.nIrdMicrMatchOnly = nIrdMicrMatchOnly;
                nUsageMask = 0x01400000;
                exchangeParams.nUsageMask = nUsageMask;
                exchangeParams.nTestDecompression = 1; // or you can use this to avoid decompressing images
                exchangeParams.nMinMicrConfidence = 0;
                exchangeParams.nTestAllItems = 0; //Test All Items
                exchangeParams.nTestMicrUpSideDown = 0; // Test MICR with Upside Down Text

                LogX9Parameters(fileName, param, param2);

                // A single call: a FileAccessError or IOError here is returned without a retry.
                rc = (X9Result)oNative.ax9ExchangeReadyEx(fileName, ref param, ref param2, ref exchangeParams);

                textResult = param.szData;
                length = param.nDataLength;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// <para>sets the AMP security license for the file</para>
        /// </summary>
        /// <param name="product">AMP Product Type</param>
        /// <param name="userDefName">Destination to put the user name</param>
        /// <param name="p1">Value for Parameter one</param>
        /// <param name="p2">value of parameter two</param>
        /// <param name="primaryLicense">primary license file location</param>
        /// <param name="secondaryLicense">secondary license file location</param>

        public X9Result SecurityEnableAppsFile(string fileName, int product, string userDefName, ulong p1, ulong p2, string primaryLicense = "", string secondaryLicense = "")
        {
            // Passes the license request straight to the native call without Start or Finish. A
            // native 0 becomes Success, and any other value is cast to X9Result unchanged.
            var rc = X9Result.Success;
            try
            {
                var result = (int)oNative.ax9SecurityEnableAppsFile(fileName, product, userDefName, p1, p2, primaryLicense, secondaryLicense);
                if (result == 0)
                {
                    rc = X9Result.Success;
                }
                else
                {
                    rc = (X9Result)result;
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// <para>sets the AMP security license for the file. The native call returns 1 on success and 0 on error.</para>
        /// </summary>
        /// <param name="product">AMP Product Type</param>
        /// <param name="userDefName">Destination to put the user name</param>
        /// <param name="p1">Value for Parameter one</param>
        /// <param name="p2">value of parameter two</param>
        /// <param name="primaryLicense">primary license file location</param>
        /// <param name="secondaryLicense">secondary license file location</param>
        public X9Result SecurityEnableAppsFileWc(string fileName, int product, string userDefName, ulong p1, ulong p2, string primaryLicense = "", string secondaryLicense = "")
        {
            // A native 1 becomes Success and 0 becomes Error; any other value is cast as is, so a
            // native 2 comes back as the X9Result with value 2. Start and Finish are not used.
            var rc = X9Result.Success;
            try
            {
                var result = oNative.ax9SecurityEnableAppsFileWc(fileName, product, userDefName, p1, p2, primaryLicense, secondaryLicense);
                if (result == 1)
                {
                    rc = X9Result.Success;
                }
                else if (result == 0)
                {
                    rc = X9Result.Error;
                }
                else
                {
                    rc = (X9Result)result;
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Calls ax9ReadMalWrite937 with image conversion and bNonABAtoCredit off and
        /// SingleImageTiff output.
        /// </summary>
        public X9Result ConvertFromMal(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bNonABAtoCredit = false;
                param.bConvertImages = false;
                param.eTiffOutput = X9TiffType.SingleImageTiff;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFromMal), nameof(oNative.ax9ReadMalWrite937)))
                {
                    rc = (X9Result)oNative.ax9ReadMalWrite937(fileName, ref param);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Same settings as ConvertFromMal but calls ax9Read937WriteMal. A missing input first
        /// returns FileOrDirDoesNotExist without Start or Finish, so LastResult is not updated for
        /// it.
        /// </summary>
        public X9Result ConvertToMal(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                if (!File.Exists(fileName))
                {
                    return X9Result.FileOrDirDoesNotExist;
                }

                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.bNonABAtoCredit = false;
                param.bConvertImages = false;
                param.eTiffOutput = X9TiffType.SingleImageTiff;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertToMal), nameof(oNative.ax9Read937WriteMal)))
                {
                    rc = (X9Result)oNative.ax9Read937WriteMal(fileName, ref param);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Positions are 1-based. If any of the three is 0 or below, an error is logged to the
        /// per-input log and ItemNotFound is returned.
        /// </summary>
        private X9Result ValidateItemInput(string fileName,int cashLetter,  int bundle, int item)
        {
            var rc = X9Result.Success;
            try
            {
                if (cashLetter <= 0 || bundle <= 0 || item <= 0)
                {
                    LogToFileAsError(fileName,
                        "CashLetter, bundle and item must be greater than 0");
                    return X9Result.ItemNotFound;
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            return rc;
        }

        /// <summary>
        /// A return reason must be exactly one character: "AB" gives ReturnReasonTooLong and an
        /// empty string gives ReturnReasonInvalid. Each is logged to the per-input log with its
        /// length.
        /// </summary>
        private X9Result ValidateReturnReason(string fileName, string returnCode)
        {
            var rc = X9Result.Success;
            try
            {
                if (returnCode.Length > 1)
                {
                    LogToFileAsError(fileName,
                        "Return reason, {0}, is invalid. Length, {1}, is larger than {2}.",
                        returnCode, returnCode.Length, 1);
                    return X9Result.ReturnReasonTooLong;
                }

                if (returnCode.Length != 1)
                {
                    LogToFileAsError(fileName,
                        "Return reason {0} is invalid. Must be {1} char",
                        returnCode,1);
                    return X9Result.ReturnReasonInvalid;
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            return rc;
        }

        private X9Result ValidateInputData(string data,int expectedLen,string filename)
        {
            var rc = X9Result.Success;
            try
            {
                if (data.Length > expectedLen)
                {
                    LogToFileAsError(null,
                        "Length of input data is larger than {0}. Length:{1} Data:{2}", expectedLen, data.Length, data);
                    return X9Result.InputDataTooLong;
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            return rc;
        }
        /// <summary>
        /// <para>Write a Return File containing all of the CashLetters from the source file and additional assigned values</para>
        /// </summary>
        public X9Result WriteReturnAll(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence, string returnCode, int occurrence)
        {
            // Calls ax9Return with the same return-code checks as WriteReturnItem but no item
            // position. The one-character code travels in szData with nDataLength 1, and an
            // occurrence of 0 or below becomes 1.
            var rc = X9Result.Success;
            try
            {
                rc = Start(returnCode,out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                rc = ValidateReturnReason(fileName, returnCode);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nDataLength = 1;
                param.szAuxFileName = auxFileName;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnAll), nameof(oNative.ax9Return)))
                {
                    rc = (X9Result)oNative.ax9Return(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Only stores the values; they take effect on the next Endorse937 or BadCharCorrection
        /// call.
        /// </summary>
        public X9Result SetEndorseDimensions(double dblEndorseTextBoxWidth, double dblEndorseTextBoxHeight, double dblEndorseRightOffset, double dblEndorseBottomOffset)
        {
            var rc = X9Result.Success;
            try
            {
                EndorseTextBoxWidth = dblEndorseTextBoxWidth;
                EndorseTextBoxHeight = dblEndorseTextBoxHeight;
                EndorseRightOffset = dblEndorseRightOffset;
                EndorseBottomOffset = dblEndorseBottomOffset;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Stores the type, font and drawing options for later endorsement calls; the font also
        /// becomes EndorseFontStyle.
        /// </summary>
        public X9Result SetEndorseOptions(X9EndorseType endorseType, string endorseFont, string endorseDrawingOptions)
        {
            var rc = X9Result.Success;
            try
            {
                EndorseType = endorseType;
                EndorseFontStyle = endorseFont;
                EndorseOptions = endorseDrawingOptions;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Calls ax9Read937Endorse with the bank and depositor text given here, plus the geometry,
        /// font, options and type stored by SetEndorseDimensions and SetEndorseOptions. Values that
        /// were never set are sent as their defaults, for example zero dimensions.
        /// </summary>
        public X9Result Endorse937(string fileName, string bankRouting, string bankName, string depositorAccountNumber, string depositorName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                X9Conversions conversions = new X9Conversions();
                var endorseParams = new X9EndorseParameters
                {
                    szBankRouting = bankRouting,
                    szBankName = bankName,
                    szDepositorAccountNumber = depositorAccountNumber,
                    szDepositorName = depositorName,
                    dBottomOffset = EndorseBottomOffset,
                    dRightOffset = EndorseRightOffset,
                    dTextBoxHeight = EndorseTextBoxHeight,
                    dTextBoxWidth = EndorseTextBoxWidth,
                    szFont = EndorseFontStyle,
                    szOptions = EndorseOptions,
                    eEndorseType = EndorseType
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(Endorse937), nameof(oNative.ax9Read937Endorse)))
                {
                    rc = (X9Result)oNative.ax9Read937Endorse(fileName, ref param, ref param2,ref endorseParams, ref conversions );
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Canadian variant of Endorse937. Only the bank name is supplied, the box dimensions and
        /// offsets are zero, and the type is fixed to Canadian; the font and options still come
        /// from the properties.
        /// </summary>
        public X9Result CanadianEndorse937(string fileName, string bankName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                X9Conversions conversions = new X9Conversions();
                var endorseParams = new X9EndorseParameters
                {
                    szBankRouting = "",
                    szBankName = bankName,
                    szDepositorAccountNumber = "",
                    szDepositorName = "",
                    dTextBoxWidth = 0,
                    dTextBoxHeight = 0,
                    dRightOffset = 0,
                    dBottomOffset = 0,
                    szFont = EndorseFontStyle,
                    szOptions = EndorseOptions,
                    eEndorseType = X9EndorseType.Canadian
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(CanadianEndorse937), nameof(oNative.ax9Read937Endorse)))
                {
                    rc = (X9Result)oNative.ax9Read937Endorse(fileName, ref param, ref param2, ref endorseParams, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Sorts and counts duplicates across all file sets. When SourcePickFile is not empty, it
        /// is sent as the second pick file. duplicateCount is passed by ref to the native call, so
        /// each retry overwrites it.
        /// </summary>
        public X9Result SortDetectDups(string fileName, bool disableAmount, int startItem, out int duplicateCount)
        {
            duplicateCount = 0;
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nFileSet = 0; // internally, zero is equal to ALL_INDEX (-1)

                X9ParametersExtra extra = new X9ParametersExtra();
                // Left unset when SourcePickFile is null or empty.
                CopyIfExists(SourcePickFile, ref extra.szPickFileTwo);

                // When disableAmount is false the amount is included in the duplicate check, and
                // when it is true the amount is left out.
                if (!disableAmount)
                {
                    LogX9Parameters(fileName, param);
                    LogX9ParametersExtra(fileName, extra);

                    int attempt = 0;
                    while (OkToAttemptMethod(ref attempt, rc, nameof(SortDetectDups), nameof(oNative.ax9SortDups)))
                    {
                        rc = (X9Result)oNative.ax9SortDups(fileName, ref param, ref duplicateCount, startItem, ref extra);
                    }
                }
                else
                {
                    LogX9Parameters(fileName, param);
                    LogX9ParametersExtra(fileName, extra);

                    int attempt = 0;
                    while (OkToAttemptMethod(ref attempt, rc, nameof(SortDetectDups), nameof(oNative.ax9SortDupsWithoutAmount)))
                    {
                        rc = (X9Result)oNative.ax9SortDupsWithoutAmount(fileName, ref param, ref duplicateCount, startItem, ref extra);
                    }
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// The five sort orders go into X9MicrSortOrder as ints. The data buffer is set up only
        /// when putData is not empty, and putData is then preloaded into it.
        /// </summary>
        public X9Result SortMicrFields(string fileName, X9SortOrder routeSortOrder, X9SortOrder accountSortOrder, X9SortOrder checkSortOrder, X9SortOrder amountSortOrder, X9SortOrder specialSortOrder, string putData)
        {
            var rc = X9Result.Success;
            try
            {
                X9Parameters param;
                StringBuilder outParm = null;
                if (putData == null || putData.Length == 0)
                {
                    rc = Start(out param);
                }
                else
                {
                    rc = Start(putData, out param, out outParm);
                }
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                X9MicrSortOrder order = new X9MicrSortOrder
                {
                    nSortOrderRoute = (int)routeSortOrder,
                    nSortOrderAccount = (int)accountSortOrder,
                    nSortOrderCheck = (int)checkSortOrder,
                    nSortOrderAmount = (int)amountSortOrder,
                    nSortOrderSpecial = (int)specialSortOrder
                };

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SortMicrFields), nameof(oNative.ax9SortMicr)))
                {
                    rc = (X9Result)oNative.ax9SortMicr(fileName, ref param, ref order);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Fills the seven header strings from ax9HeaderInFile; the native error string stays local
        /// and is not returned.
        /// </summary>
        public X9Result GetHeaderInFile(string fileName, out string immedDestRouting, out string immedOrigRouting, out string immedDestName, out string immedOrigName, out string fileCreationDate, out string fileCreationTime, out string fileIDModifier)
        {
            immedDestRouting = "";
            immedOrigRouting = "";
            immedDestName = "";
            immedOrigName = "";
            fileCreationDate = "";
            fileCreationTime = "";
            fileIDModifier = "";
            var rc = X9Result.Success;

            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }
                var errStr = "";

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(GetHeaderInFile), nameof(oNative.ax9HeaderInFile)))
                {
                    rc = (X9Result) oNative.ax9HeaderInFile(ref param, fileName, ref errStr, ref immedDestRouting, ref immedOrigRouting, ref immedDestName, ref immedOrigName, ref fileCreationDate, ref fileCreationTime, ref fileIDModifier);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc,false, false);
            return rc;
        }

        /// <summary>
        /// Returns the item, cash-letter and record counts and the total amount, as a 64-bit value,
        /// from ax9ItemsInFile.
        /// </summary>
        public X9Result GetItemsInFile(string fileName, out int items, out int cashLetters, out int records, out long amount)
        {
            items = 0;
            cashLetters = 0;
            records = 0;
            amount = 0;
            var rc = X9Result.Success;

            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);


                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(GetItemsInFile), nameof(oNative.ax9ItemsInFile)))
                {
                    rc = (X9Result)oNative.ax9ItemsInFile(ref param, fileName, ref items, ref cashLetters, ref records, ref amount);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false,false);
            return rc;
        }

        /// <summary>
        /// Calls ax9GroupAccount with the file set and auxFileName.
        /// </summary>
        public X9Result GroupAccount(string fileName, int fileSetIndex, string auxFileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nFileSet = fileSetIndex;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(GroupAccount), nameof(oNative.ax9GroupAccount)))
                {
                    rc = (X9Result)oNative.ax9GroupAccount(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Calls ax9SortPayor with the file set and auxFileName and the buffer-backed block.
        /// </summary>
        public X9Result SortPayor(string fileName, int fileSetIndex, string auxFileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.nFileSet = fileSetIndex;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SortPayor), nameof(oNative.ax9SortPayor)))
                {
                    rc = (X9Result)oNative.ax9SortPayor(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        public X9Result StartProgressDialogEx(IntPtr hWnd, int hst, string strTitle)
        {
            //Do Nothing - Deprecated
            return X9Result.Success;
        }

        public X9Result StopProgressDialogEx()
        {
            //Do Nothing - Deprecated
            return X9Result.Success;
        }

        public X9Result UpdateProgressDialog(IntPtr hWnd, int hst, int nTotalItems, int nCurrentItem, int nTotalStages, int nCurrentStage, string strStageDescription)
        {
            //Do Nothing - Deprecated
            return X9Result.Success;
        }

        /// <summary>
        /// <para>set tracing ( debugging ) properties</para>
        /// </summary>
        /// <param name="traceFile">destination to place log file</param>
        /// <param name="traceEnableFlag">boolean to determine whether AX9LIB writes to the log file or not</param>
        /// <returns></returns>
        public X9Result EnableTrace(string traceFile, bool traceEnableFlag)
        {
            // Start(out X9Parameters) also calls this with LogFile and EnableVerboseLogging on
            // every successful setup. It runs Finish with no file name, so it updates LastResult,
            // LastMessage and LastProcessTime.
            var rc = X9Result.Success;
            try
            {
                ActiveTraceFlag = traceEnableFlag;
                rc = (X9Result) oNative.x9TraceEnable(traceEnableFlag, traceFile);
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Goes through LogMessage, so the text is traced only when EnableVerboseLogging is on.
        /// </summary>
        public X9Result OutputTraceMessage(string traceMessage)
        {
            return LogMessage(traceMessage);
        }


        /// <summary>
        /// <para>1. determine the formatting convention used from the string value - X9, ANSI, PIX and more
        /// 2. places separators in the MICR line using information about the formatting convention
        /// 3. remove separators from the MICR line
        /// </para>
        /// </summary>
        /// <param name="formatData">source data containing the string value which is testing for format</param>
        /// <param name="inAuxOnUs">original aux on us value</param>
        /// <param name="inOnUs">input onus value</param>
        /// <param name="outAuxOnUs">output format result storing the modified aux on us value</param>
        /// <param name="outOnUs">output format result storing the modified onus value</param>
        /// <param name="outAccount">output format result storing the modified account value</param>
        /// <param name="outNotAccount">output format result storing the modified check value</param>
        /// <param name="accountType">number representing the account format as returned by AX9LIB</param>
        /// <returns></returns>
        public X9Result ParseAccount(string formatData, string inAuxOnUs, string inOnUs, out string outAuxOnUs, out string outOnUs, out string outAccount, out string outNotAccount, out int accountType)
        {
            // Calls ax9AccountParse with formatData preloaded in the buffer and a fixed position
            // of cash letter 1, bundle 1, item 1. A missing working folder is tolerated: Start
            // then leaves the other parameter fields at their defaults and skips trace set-up, but
            // the native call still runs.
            outAuxOnUs = inAuxOnUs;
            outOnUs = inOnUs;
            outAccount = "";
            outNotAccount = "";
            accountType = 0;

            var rc = X9Result.Success;

            try
            {
                rc = Start(formatData, out X9Parameters  param, out StringBuilder outParm);
                // Only this code is ignored; any other setup failure still ends the call.
                if (rc == X9Result.WorkingDirectoryNotSet)
                {
                    rc = X9Result.Success;
                }
                if (rc != X9Result.Success)
                {
                    Finish(null, ref rc);
                    return rc;
                }

                param.nCashLetter = 1;
                param.nBundle = 1;
                param.nItem = 1;

                LogX9Parameters("",param);
                LogToFile(null, "Input: {0} {1} {2} {3}", outAuxOnUs, outOnUs, outAccount, outNotAccount);

                rc = (X9Result)oNative.ax9AccountParse(ref param, ref outOnUs, ref outAuxOnUs, ref outAccount, ref outNotAccount, ref accountType);

                LogToFile(null, "Output: {0} {1} {2} {3}", outAuxOnUs, outOnUs, outAccount, outNotAccount);
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Probes a file's text encoding, data byte order and TIFF byte order with ax9TypeTest. On
        /// failure all three outputs stay Unknown.
        /// </summary>
        public X9Result GetFileType(string fileName, out X9CharType encoding, out X9ByteOrder byteOrder, out X9ByteOrder tifByteOrder)
        {
            encoding = X9CharType.Unknown;
            byteOrder = X9ByteOrder.Unknown;
            tifByteOrder = X9ByteOrder.Unknown;

            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(GetFileType), nameof(oNative.ax9TypeTest)))
                {
                    rc = (X9Result)oNative.ax9TypeTest(fileName, ref param, ref conversions);
                }

                if (rc == X9Result.Success)
                {
                    encoding = conversions.convertToChar;
                    byteOrder = conversions.convertToByte;
                    tifByteOrder = conversions.convertTiffToByte;
                    // Side effect: later operations send the detected version as nVersion61Sour
                    // until a caller changes VersionSourceRecord61.
                    VersionSourceRecord61 = param.nVersion61Sour;
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc, false, false);
            return rc;
        }

        /// <summary>
        /// Get license availablefor the different AMP products. Ax9Lib is the default. LicProductCode.Ax9Lib must be used to determine Ax9Lib availablity.
        /// </summary>
        /// <param name="productCode">Ax9Lib, Speed1, Speed2, Speed3, Speed4 or Speed5</param>
        /// <param name="availability">Available or SeatsExceeded</param>
        /// <param name="info">License duration. 'Expires n days' or 'Perpetual'</param>
        /// <returns></returns>
        public X9Result GetLicenseAvailability(LicProductCode productCode, out LicAvailability availability, out string info)
        {
            // Needs only the plain Start, so no working folder is required. The folders from
            // RefreshLicense, null until it runs, tell the native side where to look.
            availability = LicAvailability.Available;
            info = "";

            var rc = X9Result.Success;

            try
            {
                rc = Start();
                if (rc != X9Result.Success)
                {
                    Finish(null, ref rc);
                    return rc;
                }

                rc = (X9Result)oNative.ax9GetLicenseAvailability((int)productCode, PrimaryFolder, SecondaryFolder, ref availability, ref info);
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Add a trace message for the current process when verbose logging is enabled.
        /// </summary>
        /// <returns></returns>
        public X9Result LogMessage(string message)
        {
            // Sends a trace line only when EnableVerboseLogging is on, then runs Finish, which
            // replaces LastResult and LastMessage. OkToAttemptMethod calls it before each retry.
            var rc = X9Result.Success;
            try
            {
                if (EnableVerboseLogging)
                {
                    rc = (X9Result)oNative.x9TraceMessage(message);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Add an Error trace message for the current process.
        /// </summary>
        /// <returns></returns>
        public X9Result LogErrorMessage(string message)
        {
            // Error traces are sent whatever EnableVerboseLogging says; Finish then runs as in
            // LogMessage.
            var rc = X9Result.Success;
            try
            {
                rc = (X9Result)oNative.x9TraceError(message);
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Null gives MicrFieldsNotSet. More than five '?' characters gives InvalidMicr:
        /// "1??2???3?" holds six and fails, while five pass. An exception while counting also gives
        /// InvalidMicr.
        /// </summary>
        private X9Result ValidateMicrLine(string micrLine)
        {
            try
            {
                if (micrLine == null)
                {
                    return X9Result.MicrFieldsNotSet;
                }

                if (micrLine.CountChar('?') > 5)
                {
                    return X9Result.InvalidMicr;
                }
            }
            catch
            {
                return X9Result.InvalidMicr;
            }
            return X9Result.Success;
        }

        /// <summary>
        /// Parse a comma delimited MICR line into its deposit area fields.
        /// </summary>
        /// <param name="source"></param>
        /// <param name="char_translator"></param>
        /// <param name="auxOnus"></param>
        /// <param name="epc"></param>
        /// <param name="route"></param>
        /// <param name="onus"></param>
        /// <param name="amount"></param>
        /// <returns></returns>
        public X9Result MicrParse(string source, string char_translator, out string auxOnus, out string epc, out string route, out string onus, out string amount)
        {
            // Validates the line before Start, so a rejected line returns without Finish. An empty
            // char_translator is replaced by the built-in translator string. Only the plain Start
            // runs, so no working folder is needed.
            auxOnus = "";
            epc = "";
            route = "";
            onus = "";
            amount = "";
            var rc = X9Result.Success;

            try
            {

                rc = ValidateMicrLine(source);
                if (rc != X9Result.Success)
                {
                    return rc;
                }
                if (string.IsNullOrEmpty(char_translator))
                {
                    char_translator = "0123456789ABCD *n";
                }

                rc = Start();
                if (rc != X9Result.Success)
                {
                    Finish(null, ref rc);
                    return rc;
                }

                rc = (X9Result)oNative.ax9MicrParse(source, char_translator, ref auxOnus, ref epc, ref route, ref onus, ref amount);
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Return-to-forward counterpart of WriteReturn, calling ax9ReturnToForwardList. Finish
        /// runs with its default flags, so NonConforming stays a failure.
        /// </summary>
        public X9Result WriteReturnToForward(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnToForward), nameof(oNative.ax9ReturnToForwardList)))
                {
                    rc = (X9Result)oNative.ax9ReturnToForwardList(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Return-to-forward counterpart of WriteReturnFindList, calling
        /// ax9ReturnToForwardFindList, with an occurrence of 0 or below read as 1.
        /// </summary>
        public X9Result WriteReturnToForwardFindList(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence, int record, int field, int occurrence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.szAuxFileName = auxFileName;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                param.nRecord = record;
                param.nField = field;
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnToForwardFindList), nameof(oNative.ax9ReturnToForwardFindList)))
                {
                    rc = (X9Result)oNative.ax9ReturnToForwardFindList(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Return-to-forward counterpart of WriteReturnAll: the same one-character return-code
        /// check, with the code sent in szData at length 1, through ax9ReturnToForward.
        /// </summary>
        public X9Result WriteReturnToForwardAll(string fileName, string auxFileName, string creatorRouting, string creatorDate, string sequence, string returnCode, int occurrence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(returnCode, out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                rc = ValidateReturnReason(fileName, returnCode);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nDataLength = 1;
                param.szAuxFileName = auxFileName;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnToForwardAll), nameof(oNative.ax9ReturnToForward)))
                {
                    rc = (X9Result)oNative.ax9ReturnToForward(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Return-to-forward counterpart of WriteReturnItem: the same return-code and position
        /// checks in the same order, with a 304-character szAuxFileName buffer, through
        /// ax9ReturnToForwardItem.
        /// </summary>
        public X9Result WriteReturnToForwardItem(string fileName, string creatorRouting, string creatorDate, string returnCode, int cashLetter, int bundle, int item, string sequence)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(returnCode, out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                rc = ValidateReturnReason(fileName, returnCode);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                rc = ValidateItemInput(fileName, cashLetter, bundle, item);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                axString.InitStr(304, ref param.szAuxFileName, out StringBuilder outAux);
                param.nDataLength = 1;
                param.szCreatorRouting = creatorRouting;
                param.szCreatorDate = creatorDate;
                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.arSequence = axConvert.StrToByteArray(sequence, 16);
                X9Conversions conversions = new X9Conversions();

                LogX9Parameters(fileName, param);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(WriteReturnToForwardItem), nameof(oNative.ax9ReturnToForwardItem)))
                {
                    rc = (X9Result)oNative.ax9ReturnToForwardItem(fileName, ref param, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Sorts items by one field. Only records 25 and 31 and fields 8, 3, 7 and 4 are accepted;
        /// anything else falls back to record 25 or field 8. For example, record 26 with field 5
        /// sorts on record 25, field 8.
        /// </summary>
        public X9Result SortItems(string fileName, int record, int field)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // Without DestinationFile the output goes to WorkingDirectory under the input's
                // file name, with no extension added.
                SetFileDefaults(ref param, fileName, false, "");

                param.nRecord = record;
                if (param.nRecord != 25 && param.nRecord != 31)
                {
                    param.nRecord = 25;
                }

                param.nField = field;
                if (param.nField != 8 && param.nField != 3 && param.nField != 7 && param.nField != 4)
                {
                    param.nField = 8;
                }

                // No progress callback for this operation, so neither the dialog nor
                // ProgressCallback is used.
                param.callback = null;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                // Retry log lines name this operation "SortItem".
                while (OkToAttemptMethod(ref attempt, rc, "SortItem", nameof(oNative.ax9SortItems)))
                {
                    rc = (X9Result)oNative.ax9SortItems(fileName, ref param);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Loads a table of contents through ax9LoadTOC and returns its count and a native handle.
        /// The pair feeds GetFieldTOC and SetFieldTOC, and the handle is released through
        /// UnLoadTOC.
        /// </summary>
        public X9Result LoadTOC(string fileName, out int tocCount, out UIntPtr hToc)
        {
            var rc = X9Result.Success;

            hToc = default(UIntPtr);
            tocCount = 0;

            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(LoadTOC), nameof(oNative.ax9LoadTOC)))
                {
                    rc = (X9Result)oNative.ax9LoadTOC(fileName, ref param,ref param2,ref tocCount, ref hToc);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Runs the buffer-backed Start like the other operations, so without a working folder it
        /// returns WorkingDirectoryNotSet and the handle is not passed to ax9UnLoadTOC.
        /// </summary>
        public X9Result UnLoadTOC(UIntPtr hToc)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(null, ref rc);
                    return rc;
                }

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(UnLoadTOC), nameof(oNative.ax9UnLoadTOC)))
                {
                    rc = (X9Result)oNative.ax9UnLoadTOC(hToc);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// GetField over a table loaded by LoadTOC. The same position rules apply, and the tocCount
        /// and pToc from LoadTOC are passed through unchanged.
        /// </summary>
        public X9Result GetFieldTOC(int tocCount, UIntPtr pToc, string fileName, int cashLetter, int bundle, int item, int record, int field, int occurrence, out string data)
        {
            var rc = X9Result.Success;
            data = "";
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.nRecord = record;
                param.nField = field;
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;
                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(GetFieldTOC), nameof(oNative.ax9GetFieldTOC)))
                {
                    rc = (X9Result)oNative.ax9GetFieldTOC(fileName, ref param, ref param2, tocCount, pToc);
                }

                data = param.szData.ToString();
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// SetField over a loaded table: data is preloaded with its length as nDataLength, and the
        /// occurrence rule matches GetField.
        /// </summary>
        public X9Result SetFieldTOC(int tocCount, UIntPtr pToc, string fileName, int cashLetter, int bundle, int item, int record, int field, int occurrence, string data)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(data, out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                param.nDataLength = data.Length;

                param.nCashLetter = cashLetter;
                param.nBundle = bundle;
                param.nItem = item;
                param.nRecord = record;
                param.nField = field;
                param.nOccurrence = occurrence <= 0 ? 1 : occurrence;

                LogX9Parameters(fileName, param);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(SetFieldTOC), nameof(oNative.ax9SetFieldTOC)))
                {
                    rc = (X9Result)oNative.ax9SetFieldTOC(fileName, ref param, ref param2, tocCount, pToc);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Passes the endorsement settings from SetEndorseDimensions and SetEndorseOptions, with
        /// both parameter blocks, to ax9BadCharCorrection; no bank or depositor text is set.
        /// </summary>
        public X9Result BadCharCorrection(string fileName)
        {
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                X9Conversions conversions = new X9Conversions();
                var endorseParams = new X9EndorseParameters
                {
                    dBottomOffset = EndorseBottomOffset,
                    dRightOffset = EndorseRightOffset,
                    dTextBoxHeight = EndorseTextBoxHeight,
                    dTextBoxWidth = EndorseTextBoxWidth,
                    szFont = EndorseFontStyle,
                    szOptions = EndorseOptions,
                    eEndorseType = EndorseType
                };

                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(BadCharCorrection), nameof(oNative.ax9BadCharCorrection)))
                {
                    rc = (X9Result)oNative.ax9BadCharCorrection(fileName, ref param, ref param2, ref endorseParams, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

         /// <summary>
         /// Calls Images.ConvertFromImages inside the retry loop without Start, so there is no
         /// working-folder check or parameter log here; Finish logs under DestinationFile.
         /// </summary>
         public X9Result ConvertFromImages(string folder, bool recursive)
        {
            var rc = X9Result.Success;
            try
            {
                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ConvertFromImages), nameof(ConvertFromImages)))
                {
                    rc = Images.ConvertFromImages(folder, recursive);
                }
            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            Finish(DestinationFile, ref rc);
            return rc;
        }

        /// <summary>
        /// Asks the license manager how many roaming users are available. Only SystemIsNotLicensed
        /// is passed on; any other code becomes Success, and the counts come back in the out
        /// values.
        /// </summary>
        public X9Result UsersAvailable(LicProductCode productCode, out bool concurrentEnvironment, out int available)
        {
            var rc = X9Result.Success;

            concurrentEnvironment = false;
            available = 0;
            try
            {
                rc = AmpLM.RoamingUsersAvailable((int) productCode, ref concurrentEnvironment, ref available) == (int)X9Result.SystemIsNotLicensed ? X9Result.SystemIsNotLicensed : X9Result.Success;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Uses the Ax9Lib product code.
        /// </summary>
        public X9Result UsersAvailable(out bool concurrentEnvironment, out int available)
        {
            return UsersAvailable(LicProductCode.Ax9Lib, out concurrentEnvironment, out available);
        }
        #region CoX API


        /// <summary>
        /// Correct MICR values and write a new correction file containing the corrected values
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="auxFileName"></param>
        /// <returns></returns>
        public X9Result MicrCorrection(string fileName, string auxFileName)
        {
            // Rewrites the file through ax9Read937Write937 with MICR correction on. auxFileName is
            // required, or AuxillaryFileNotSet is returned. Both Record 61 versions are first
            // reduced with x9BaseFormat, and a base of 5 is raised to 6.
            var rc = X9Result.Success;
            try
            {
                rc = Start(out X9Parameters param, out X9Parameters2 param2, out StringBuilder outParm);
                if (rc == X9Result.Success && string.IsNullOrEmpty(auxFileName))
                {
                    rc = X9Result.AuxillaryFileNotSet;
                }

                if (rc != X9Result.Success)
                {
                    Finish(fileName, ref rc);
                    return rc;
                }

                // If user failed to select 61s non EBCDIC, set the destination version to full EBCDIC for MICR correction
                param.nVersion61Dest = oNative.x9BaseFormat(param.nVersion61Dest);
                param.nVersion61Sour = oNative.x9BaseFormat(param.nVersion61Sour);
                if (param.nVersion61Dest == 5)
                {
                    param.nVersion61Dest = 6;
                }
                if (param.nVersion61Sour == 5)
                {
                    param.nVersion61Sour = 6;
                }

                X9Conversions conversions = new X9Conversions();

                // Turns correction on for this call only; StartParam2 leaves it at the structure
                // default.
                param2.bCorrectMicr = true;
                param.szAuxFileName = auxFileName;
                LogX9Parameters(fileName, param, param2);
                LogX9Conversions(fileName, conversions);

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(MicrCorrection), nameof(oNative.ax9Read937Write937)))
                {
                    //Write back all items regarles if they were corrected or not
                    rc = (X9Result)oNative.ax9Read937Write937(fileName, ref param, ref param2, ref conversions);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(fileName, ref rc);
            return rc;
        }

        /// <summary>
        /// Match MICR fields with an image's MICR line
        /// </summary>
        /// <param name="micrFields"> MICR fields to match to the MICR line</param>
        /// <param name="minConfidences">MICR fields minimum confidence to match, otherwise return NoMatch</param>
        /// <param name="minCharConfidence">Image's MICR field minimum confidence character. Default 80</param>
        /// <param name="image">Image to use to fetch the MICR line from</param>
        /// <returns></returns>
        public MicrMatchResult MicrMatch(MicrFields micrFields, MicrFieldsConfidence minConfidences, int minCharConfidence, byte[] image)
        {
            // Compares the given MICR fields with the MICR line read from an image. Errors are
            // reported in result.X9Result rather than as a return code, and Finish is not called.
            // Images under 50 bytes are rejected as ImageNotFound. Minimum confidences of 0 or
            // below fall back to 94 for routing, on-us and aux on-us, 0 for amount, and 80 per
            // character.
            var result = new MicrMatchResult();
            try
            {
                if (string.IsNullOrEmpty(WorkingDirectory))
                {
                    result.X9Result = X9Result.WorkingDirectoryNotSet;
                    return result;
                }

                if (image == null || image.Length < 50)
                {
                    result.X9Result = X9Result.ImageNotFound;
                    LogToFileAsError(null, "Image is null or empty");
                    return result;
                }

                X9ExchangeParameters param = new X9ExchangeParameters
                {
                    nRouteMinConfidence = minConfidences.Routing <= 0 ? 94 : minConfidences.Routing,
                    nAmountMinConfidence = minConfidences.Amount <= 0 ? 0 : minConfidences.Amount,
                    nAccountMinConfidence = minConfidences.OnUs <= 0 ? 94 : minConfidences.OnUs,
                    nCheckMinConfidence = minConfidences.AuxOnUs <= 0 ? 94 : minConfidences.AuxOnUs,
                    nMinMicrConfidence = minCharConfidence <= 0 ? 80 : minCharConfidence
                };

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, result.X9Result, nameof(MicrMatch), nameof(oNative.ax9MicrMatch)))
                {
                    // Null or empty fields are sent as empty strings, and every 'A' is removed
                    // from the routing field, so "A12345678A" is sent as "12345678".
                    result.X9Result = (X9Result)oNative.ax9MicrMatch(micrFields.AuxOnUs.DefaultIfNullOrEmpty(""), micrFields.Epc.DefaultIfNullOrEmpty(""), micrFields.Routing.DefaultIfNullOrEmpty("").Replace("A", ""), micrFields.OnUs.DefaultIfNullOrEmpty(""), micrFields.Amount.DefaultIfNullOrEmpty(""), image, image.Length, ref param, ref result.MicrFieldsConfidence, ref result.MinConfidence, ref result.TotalConfidence, ref result.NumAsterisks, ref result.NumCorrected, ref result.CorrectedMicrFields.AuxOnUs, ref result.CorrectedMicrFields.Epc, ref result.CorrectedMicrFields.Routing, ref result.CorrectedMicrFields.OnUs, ref result.CorrectedMicrFields.Amount);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref result.X9Result);
            }
            return result;
        }

        /// <summary>
        /// Reads MICR fields from a camera image with an empty locale and config path. The outputs
        /// are converted from the result byte arrays even when the call failed.
        /// </summary>
        internal X9Result MicrReadCamera(byte[] image, out string auxOnus, out string epc, out string route, out string onus, out string amount, out int confidence)
        {
            var rc = X9Result.Success;
            auxOnus = "";
            epc = "";
            route = "";
            onus = "";
            amount = "";
            confidence = 0;

            try
            {
                if (string.IsNullOrEmpty(WorkingDirectory))
                {
                    rc = X9Result.WorkingDirectoryNotSet;
                    return rc;
                }

                if (image == null || image.Length < 50)
                {
                    rc = X9Result.ImageNotFound;
                    LogToFileAsError(null, "Image is null or empty");
                    return rc;
                }

                var configPath = "";
                var locale = "";

                X9CameraRes cameraResult = new X9CameraRes();
                X9MicrInfo micrInfo = new X9MicrInfo();

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(MicrReadCamera), nameof(oNative.ax9ReadCamera)))
                {
                    rc = (X9Result)oNative.ax9ReadCamera(image, image.Length, locale, ref configPath, ref cameraResult, ref micrInfo);
                }

                auxOnus = axConvert.ByteArrayToString(ref cameraResult.arAuxOnUs);
                epc = axConvert.ByteArrayToString(ref micrInfo.arEpc);
                route = axConvert.ByteArrayToString(ref cameraResult.arRoute);
                onus = axConvert.ByteArrayToString(ref cameraResult.arOnUs);
                amount = axConvert.ByteArrayToString(ref micrInfo.arAmount);
                // Confidence is reported only when MICROK is positive; otherwise it stays 0.
                confidence = cameraResult.MICROK > 0 ? cameraResult.MICRCONF : 0;
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Reads the MICR line with ax9ReadMicr, trims it and splits it through MicrParse, which
        /// runs its own Start and Finish. Confidence is set to 100 only when both steps succeed.
        /// </summary>
        public X9Result MicrRead(byte[] image, out string auxOnus, out string epc, out string route, out string onus, out string amount, out int confidence, string char_translator = "")
        {
            var rc = X9Result.Success;
            auxOnus = "";
            epc = "";
            route = "";
            onus = "";
            amount = "";
            confidence = 0;

            try
            {
                if (string.IsNullOrEmpty(WorkingDirectory))
                {
                    rc = X9Result.WorkingDirectoryNotSet;
                    return rc;
                }

                if (image == null || image.Length < 50)
                {
                    rc = X9Result.ImageNotFound;
                    LogToFileAsError(null, "Image is null or empty");
                    return rc;
                }

                X9MicrInfo micrInfo = new X9MicrInfo();

                rc = (X9Result)oNative.ax9ReadMicr(image, image.Length, ref micrInfo);
                if (rc == X9Result.Success)
                {
                    var micr = axConvert.ByteArrayToString(ref micrInfo.resultchar).Trim();
                    // rc keeps the result of the read, so a line that MicrParse rejects still
                    // returns Success here, with confidence 0.
                    if (MicrParse(micr, char_translator, out auxOnus, out epc, out route, out onus, out amount) == X9Result.Success)
                    {
                        auxOnus = auxOnus.Trim();
                        epc = epc.Trim();
                        route = route.Trim();
                        onus = onus.Trim();
                        amount = amount.Trim();
                        confidence = 100;
                    }
                }
            }
            catch(Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        #endregion

        /// <summary>
        /// <para>Delete clearing with item records from a CSV string array</para>
        /// </summary>
        /// <param name="fileLines"></param>
        /// <returns></returns>

        public X9Result Delete61Items(ref string[] fileLines)
        {
            // Removes credit blocks from CSV lines in memory through RemoveCreditRecordFromCsv. If
            // an exception escapes, the result is CsvSourceFormatError.
            var rc = X9Result.Success;
            try
            {
                fileLines = RemoveCreditRecordFromCsv(fileLines);
            }
            catch (Exception ex)
            {
                rc = X9Result.CsvSourceFormatError;
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// <para>Delete clearing with item records from a 937 CASHLETTER file</para>
        /// </summary>
        /// <param name="from937File"></param>
        /// <param name="encoding"></param>
        /// <param name="byteOrder"></param>
        /// <param name="tiffByteOrder"></param>
        /// <returns></returns>

        public X9Result Delete61Items(string from937File, X9CharType encoding, X9ByteOrder byteOrder, X9ByteOrder tiffByteOrder)
        {
            // Round trip through CSV: export with ConvertToCsvSit, drop the credit blocks, rebuild
            // with ConvertFromCsv using destination version 0, balance the rebuilt file, then move
            // it to the requested destination. For a.937 with working folder W and no
            // DestinationFile, the CSV is W\a.937_no61.937_no61.csv and the rebuilt file is
            // W\a.937_no61.937. Any exception becomes CsvSourceFormatError.
            var rc = X9Result.Success;
            if (string.IsNullOrWhiteSpace(WorkingDirectory) || !Directory.Exists(WorkingDirectory))
            {
                rc = X9Result.WorkingDirectoryNotSet;
                LogToFileAsError(null, "Delete61Items - Working directory not set or does not exist.");
                return rc;
            }
            try
            {
                if (string.IsNullOrWhiteSpace(DestinationFile))
                {
                    DestinationFile = $"{WorkingDirectory}\\{Path.GetFileName(from937File)}_no61.937";
                }
                // The requested destination is kept so it can be restored into DestinationFile at
                // the end.
                var save = DestinationFile;
                var fileNameLessCreditRecords = $"{DestinationFile}_no61.csv";
                DestinationFile = fileNameLessCreditRecords;
                rc = ConvertToCsvSit(from937File);
                if (rc == X9Result.Success)
                {
                    var noCreditItems = File.ReadAllLines(fileNameLessCreditRecords);
                    noCreditItems = RemoveCreditRecordFromCsv(noCreditItems);
                    // If nothing remains, the exported CSV is left unchanged.
                    if (noCreditItems != null && noCreditItems.Length > 0)
                    {
                        File.WriteAllLines(fileNameLessCreditRecords, noCreditItems);
                    }
                }

                if (rc == X9Result.Success)
                {
                    DestinationFile = $"{WorkingDirectory}\\{Path.GetFileName(from937File)}_no61.937";
                    var savedVersionDestRecord61 = VersionDestRecord61;
                    // Destination version 0 is used for the rebuild, and the caller's setting is
                    // restored below.
                    VersionDestRecord61 = 0;
                    rc = ConvertFromCsv(fileNameLessCreditRecords, encoding, byteOrder, tiffByteOrder);
                    if (rc == X9Result.Success)
                    {
                        // The helper instance balances with its own defaults for logging and
                        // formats; only WorkingDirectory is shared.
                        var x9 = new X9Lib { WorkingDirectory = WorkingDirectory };
                        rc = x9.Balance(DestinationFile);
                        // An existing file at the requested destination is deleted so the move can
                        // take its name.
                        if (File.Exists(save) && save != DestinationFile)
                        {
                            File.Delete(save);
                        }
                        File.Move(DestinationFile, save);
                    }
                    VersionDestRecord61 = savedVersionDestRecord61;
                }
                DestinationFile = save;
            }
            catch (Exception ex)
            {
                rc = X9Result.CsvSourceFormatError;
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// <para>Add a Record28 to every clearing item which does not already have one from a 937 file. This is useful when forwarding returns as the second endorsing bank is required in the Record 28.</para>
        /// </summary>
        /// <param name="from937File"></param>
        /// <param name="onlyAddIfNotExists">Only add a Record28 to items which doesn't already have one</param>
        /// <param name="endorsingBankRouting">Used for populating the Endorsing Bank Routing Number field.</param>
        /// <param name="record28Type"></param>
        /// <returns></returns>
        public X9Result AddRecord28(string from937File, X9CharType encoding, X9ByteOrder byteOrder, X9ByteOrder tiffByteOrder, bool onlyAddIfNotExists, string endorsingBankRouting, Record28Type record28Type)
        {
            // Same CSV round trip as Delete61Items, but the edit step is AddRecord28ToCsv and the
            // intermediate files end in _add28csv.csv and _add28.937. DestinationFile and
            // VersionDestRecord61 are restored before returning.
            var rc = X9Result.Success;
            if (string.IsNullOrWhiteSpace(WorkingDirectory) || !Directory.Exists(WorkingDirectory))
            {
                rc = X9Result.WorkingDirectoryNotSet;
                LogToFileAsError(null, "AddRecord28 - Working directory not set or does not exist.");
                return rc;
            }

            try
            {
                if (string.IsNullOrWhiteSpace(DestinationFile))
                {
                    DestinationFile = $"{WorkingDirectory}\\{Path.GetFileName(from937File)}_add28.937";
                }
                var save = DestinationFile;
                var fileNameAdd28Csv = $"{DestinationFile}_add28csv.csv";
                DestinationFile = fileNameAdd28Csv;
                rc = ConvertToCsvSit(from937File);
                if (rc == X9Result.Success)
                {
                    var csvLines = File.ReadAllLines(fileNameAdd28Csv);
                    csvLines = AddRecord28ToCsv(csvLines, onlyAddIfNotExists, endorsingBankRouting, record28Type);
                    if (csvLines != null && csvLines.Length > 0)
                    {
                        File.WriteAllLines(fileNameAdd28Csv, csvLines);
                    }
                }

                if (rc == X9Result.Success)
                {
                    DestinationFile = $"{WorkingDirectory}\\{Path.GetFileName(from937File)}_add28.937";
                    var savedVersionDestRecord61 = VersionDestRecord61;
                    VersionDestRecord61 = 0;
                    rc = ConvertFromCsv(fileNameAdd28Csv, encoding, byteOrder, tiffByteOrder);
                    if (rc == X9Result.Success)
                    {
                        var x9 = new X9Lib { WorkingDirectory = WorkingDirectory };
                        rc = x9.Balance(DestinationFile);
                        if (File.Exists(save) && save != DestinationFile)
                        {
                            File.Delete(save);
                        }
                        File.Move(DestinationFile, save);
                    }
                    VersionDestRecord61 = savedVersionDestRecord61;
                }
                DestinationFile = save;
            }
            catch (Exception ex)
            {
                rc = X9Result.CsvSourceFormatError;
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// <para>Add a Record28 to every clearing item which does not already have one from a CSV Header. This is useful when forwarding returns as the second endorsing bank is required in the Record 28.</para>
        /// </summary>
        /// <param name="fileLines"></param>
        /// <param name="onlyAddIfNotExists">Only add a Record28 to items which doesn't already have one</param>
        /// <param name="endorsingBankRouting">Used for populating the Endorsing Bank Routing Number field.</param>
        /// <param name="record28Type"></param>
        /// <returns></returns>
        public X9Result AddRecord28(ref string[] fileLines, bool onlyAddIfNotExists, string endorsingBankRouting, Record28Type record28Type)
        {
            // Edits CSV lines in memory. The loop runs once, because rc stays Success. If
            // AddRecord28ToCsv throws, the result is CsvSourceFormatError and fileLines is left as
            // it was.
            var rc = X9Result.Success;

            try
            {
                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(AddRecord28), nameof(AddRecord28ToCsv)))
                {
                    fileLines = AddRecord28ToCsv(fileLines, onlyAddIfNotExists, endorsingBankRouting, record28Type);
                }
            }
            catch (Exception ex)
            {
                rc = X9Result.CsvSourceFormatError;
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Drops each credit block. A line whose first field contains 61 is removed and starts
        /// removal, which continues up to the next line whose first field contains 25; that line is
        /// kept and ends the block. Example: 10, 20, 61, 62, 25, 26, 50 becomes 10, 20, 25, 26, 50.
        /// A null or empty input is returned as is.
        /// </summary>
        private string[] RemoveCreditRecordFromCsv(string[] lines)
        {
            var newLines = new List<string>();
            if (lines == null || lines.Length == 0)
            {
                return lines;
            }

            try
            {
                var inCredit = false;
                var foundRecord25 = false;

                foreach (var thisLine in lines)
                {
                    // Only the first comma-separated field is examined, and it is matched with
                    // Contains.
                    var fields = thisLine.Split(',');
                    var keep = true;

                    if (fields[0].Contains("61"))
                    {
                        keep = false;
                        inCredit = true;
                        foundRecord25 = false;
                    }
                    else if (inCredit && fields[0].Contains("25") && !foundRecord25)
                    {
                        foundRecord25 = true;
                    }
                    else if (inCredit && !foundRecord25)
                    {
                        keep = false;
                    }
                    if (keep)
                    {
                        newLines.Add(thisLine);
                    }
                }
            }
            catch (Exception ex)
            {
                var rc = X9Result.CsvSourceFormatError;
                HandleException(ex, ref rc);
            }

            // If a line throws, the error is handled and the lines kept so far are returned.
            return newLines.ToArray();
        }

        /// <summary>
        /// Inserts a record 28 before the first 50 line of each item. The date comes from the
        /// latest 20 line, the sequence from the item's 25 line, and the routing and type from the
        /// arguments; the item's addendum count is raised. An item without a 50 line is left alone.
        /// A null or empty input is returned as is.
        /// </summary>
        private string[] AddRecord28ToCsv(string[] lines, bool onlyAddIfNotExists, string endorsingBankRouting, Record28Type record28Type)
        {
            var rc = X9Result.Success;
            var newLines = new List<string>();
            if (lines == null || lines.Length == 0)
            {
                return lines;
            }
            try
            {
                var inClearing = false;
                var hasRecord28 = false;
                var add28Count = 0;
                var item25Index = 0;
                var itemSeqNum = string.Empty;
                var endorseDate = DateTime.Today;
                var lineCount = 0;

                foreach (var thisLine in lines)
                {
                    var fields = thisLine.Split(',');
                    // Each 20 line sets the endorsement date for the items that follow, from the
                    // digits of field 5.
                    if (fields[0].Contains("20"))
                    {
                        endorseDate = fields[5].RemoveNonNumerics().ToDateTime(true);
                    }

                    // A 25 line starts an item: the counters reset, the item sequence comes from
                    // the digits of field 7, and item25Index records where the line sits in
                    // newLines so its count field can be raised later.
                    if (fields[0].Contains("25"))
                    {
                        inClearing = true;
                        hasRecord28 = false;
                        add28Count = 0;
                        itemSeqNum = fields[7].RemoveNonNumerics();
                        item25Index = lineCount;
                    }
                    else if (inClearing && fields[0].Contains("28"))
                    {
                        add28Count++;
                    }
                    else if (inClearing && fields[0].Contains("50") && !hasRecord28)
                    {
                        // Inserts when onlyAddIfNotExists is false, or when it is true and no 28
                        // was seen. The new 28 is numbered after the existing ones, so one
                        // existing 28 makes the new one number 2.
                        if ((onlyAddIfNotExists && add28Count == 0) || !onlyAddIfNotExists)
                        {
                            add28Count++;
                            var record28 = Record28Factory.Create(record28Type);
                            record28.CheckDetailAddendumCRecordNumber = add28Count;
                            record28.EndorsingBankEndorsementDate = endorseDate;
                            record28.EndorsingBankItemSequenceNumber = itemSeqNum;
                            record28.EndorsingBankRoutingNumber = endorsingBankRouting;
                            record28.TruncationIndicator = "N";
                            newLines.Add(record28.ToCsvLine());
                            lineCount++;
                            hasRecord28 = true;
                            // Raises the addendum count in field 12 of the item's 25 line as two
                            // digits, so 01 becomes 02; a field that is not numeric is left
                            // unchanged.
                            var f = newLines[item25Index].Split(',');
                            int ii;
                            if (int.TryParse(f[Record25AddendumCountField].RemoveNonNumerics(), out ii))
                            {
                                ii++;
                                f[Record25AddendumCountField] = ii.ToString("00");
                                newLines[item25Index] = f.ToCsvLine();
                            }
                        }
                        // Any further 50 lines in the same item pass through unchanged until the
                        // next 25 line.
                        inClearing = false;

                    }
                    newLines.Add(thisLine);
                    // lineCount always equals newLines.Count, which keeps item25Index valid after
                    // an inserted 28 line.
                    lineCount++;
                }
            }
            catch (Exception ex)
            {
                rc = X9Result.CsvSourceFormatError;
                HandleException(ex, ref rc);
                // Rethrown after handling, so the public callers can report CsvSourceFormatError.
                throw;
            }

            return newLines.ToArray();
        }
    }
}
