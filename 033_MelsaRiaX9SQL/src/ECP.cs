/*
 * Turns one source file into a set of export files in a configured destination folder, driving a
 * single X9 library object through three conversions in order. The first makes a "CH" file named
 * from the cash-letter date and file order, the second an MCR file, and the third a CSV that is
 * built in the system temp folder and then moved beside the other two. The public ConvertToECP
 * reads the file's order and date from the database, maps the export options to library encoding
 * and byte order, and calls the private overload. The private overload logs and rethrows; the
 * public one logs again and reports failure as false. The deleteFiles flag decides whether the
 * temp work files left after each step are removed.
 */
using System;
using System.Linq;
using System.IO;
using MelsaRia.X9Lib;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL
{
    public class ECP
    {
        /// <summary>
        /// Only written through the DeleteFile setter; when true, the private conversion removes
        /// the log and table files each step leaves in the system temp folder.
        /// </summary>
        bool deleteFiles = false;

        public bool DeleteFile { set { deleteFiles = value; } }

        public ECP()
        {

        }

        /// <summary>
        /// Best-effort delete: a missing file is skipped and any delete error is swallowed, so
        /// cleanup cannot abort a conversion.
        /// </summary>
        private void Delete(string file)
        {
            if (File.Exists(file))
            {
                try
                {
                    File.Delete(file);
                }
                catch (Exception ) { /*We don't want to kill it here*/ }
            }
        }
        

        /// <summary>
        /// Writes the converted file, MCR and CSV into dstPath. Errors are logged and then
        /// rethrown to the caller.
        /// </summary>
        private string ConvertToECP(ExportOptions o, string srcFile, string dstPath, X9CharType encoding, X9ByteOrder byteOrder,
            DateTime date, int index)
        {
            // Created before the try so the catch can log any failure, including the checks on the
            // destination path.
            DBLogger log = new DBLogger();

            try
            {
                IX9Lib x9 = new MelsaRia.X9Lib.X9Lib();
                // The same library object serves all three steps, and its WorkingDirectory is
                // replaced by the system temp folder before the first conversion call.
                x9.WorkingDirectory = o.WorkFolder;

                X9Result result = X9Result.Success;

                if (!Directory.Exists(dstPath))
                {
                    throw new Exception("Destination path does not exist. " + dstPath);
                }
                
                // Cleanup paths below are built from this folder plus the source name, either with
                // or without its extension.
                string tempFolder = Path.GetTempPath();
                string filenameOnly = Path.GetFileNameWithoutExtension(srcFile);
                string ext = Path.GetExtension(srcFile);

                // The name is "CH" plus two-digit month, day and year, then "." plus the index
                // padded to two digits. Index 3 gives extension ".03"; index 123 gives ".123",
                // because the "00" format pads but never truncates.
                string outputFile = Path.Combine(dstPath, "CH" + date.ToString("MMddyy") + "." + index.ToString("00"));
                // Existing output is refused, so a second run for the same date and file order
                // fails until the earlier file is removed.
                if (File.Exists(outputFile))
                {
                    throw new Exception(outputFile + " already exists");
                }

                x9.DestinationFile = outputFile;
                x9.VersionSourceRecord61 = 1;
                // This setting persists on the reused object and is reset before the MCR step
                // below.
                x9.VersionDestRecord61 = 16;
                x9.WorkingDirectory = tempFolder;
                result = x9.ConvertFrom937(srcFile, encoding, byteOrder, X9ByteOrder.LittleEndian, false, false);

                // The ".sem" file next to the output is removed whatever deleteFiles says. All
                // cleanup here runs before the result check, so it also happens when the
                // conversion failed.
                Delete(outputFile + ".sem");
                if (deleteFiles)
                {
                    Delete(Path.Combine(tempFolder, filenameOnly + ext + " TOC.log"));
                    Delete(Path.Combine(tempFolder, filenameOnly + ext + ".TOC"));
                    Delete(Path.Combine(tempFolder, filenameOnly + ext));
                    Delete(Path.Combine(tempFolder, filenameOnly + ".log"));
                }

                if (result != X9Result.Success)
                {
                    throw new Exception("Error " + result.ToString());
                }
                //Create the MCR
                string outputMCR = Path.Combine(dstPath, filenameOnly + ".mcr");
                // Reuses the same object, so only the destination and record version change; the
                // working directory stays the temp folder.
                x9.DestinationFile = outputMCR;
                x9.VersionDestRecord61 = 1;
                string strMCR;
                int nNumMCRRecords;
                // strMCR and nNumMCRRecords receive outputs that this method does not use.
                result = x9.ConvertFrom937Ex(srcFile, encoding, byteOrder, X9ByteOrder.LittleEndian, false, false, "52", out strMCR, out nNumMCRRecords);
                Delete(outputMCR + ".sem");
                if (deleteFiles)
                {
                    Delete(Path.Combine(tempFolder, filenameOnly + ".mcr TOC.log"));
                    Delete(Path.Combine(tempFolder, filenameOnly + ".mcr.TOC"));
                    Delete(Path.Combine(tempFolder, filenameOnly + ".log"));
                }

                if (result != X9Result.Success)
                {
                    throw new Exception("Error converting from 937. " + result.ToString());
                }

                    
                // The CSV is expected in temp under the full source name, but it is moved to a
                // name without that extension. For example, source "abc.x9" gives temp
                // "abc.x9.csv", which is moved to "abc.csv" in dstPath.
                string srcToFile = Path.Combine(Path.GetTempPath(), Path.GetFileName(srcFile) + ".csv");
                string dstToFile = Path.Combine(dstPath, filenameOnly + ".csv");
                //TOBLOB
                result = x9.ConvertToCsvBlob(srcFile);
                
                if (deleteFiles)
                {
                    Delete(Path.Combine(tempFolder, filenameOnly + ext + ".log"));
                }

                if (result != X9Result.Success)
                {
                    throw new Exception("Error converting to Csv blob. " + result.ToString());
                }

                try
                {
                    // File.Move throws if dstToFile exists. The rewrap keeps only the message, not
                    // the original exception.
                    File.Move(srcToFile, dstToFile);
                }
                catch (Exception ex)
                {
                    throw new Exception("Error moving file. " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                // Rethrowing means the public overload logs the same failure a second time.
                log.LogErrorMessage(ex, "Error converting to ECP");
                throw;
            }

            // Returns the destination folder, not the name of any single output file.
            return dstPath; //Return the path with the 4 exported files
        }

        /// <summary>
        /// Returns false when the conversion fails, including failures inside the inner conversion,
        /// which are logged there as well.
        /// </summary>
        public bool ConvertToECP(string filename, ExportOptions o)
        {
            DBLogger log = new DBLogger();
            bool bRet = true;
            try
            {
                // Ties every log entry from this call to the file being exported.
                log.FileID = o.FileID;

                if( String.IsNullOrEmpty(o.ECPDestinationFolder))
                    throw new Exception("ECP Desitination Folder is not configured.");

                // Creating the folder here lets the private overload's existence check pass on
                // first use.
                if (!Directory.Exists(o.ECPDestinationFolder))
                    Directory.CreateDirectory(o.ECPDestinationFolder);
                
                // Started before the database lookups, so the logged duration includes them as
                // well as the conversion.
                MelsaRia.Tools.Benchmark b = new MelsaRia.Tools.Benchmark();

                // Any encoding other than EBCDIC maps to Ascii, and any byte order other than
                // Motorola maps to Intel.
                X9CharType x9Type = o.FileEncodingType == FileEncodingType.EBCDIC ? X9CharType.Ebcdic : X9CharType.Ascii;
                X9ByteOrder x9ByteOrder = o.ByteOrderType == ByteOrderType.Motorola ? X9ByteOrder.Motorola : X9ByteOrder.Intel;
                                
                FileDetailQuery q = new FileDetailQuery();
                q.ConnectionString = X9Settings.ConnectionString;
                // The file order becomes the output file's two-digit extension, and the
                // cash-letter date becomes its name.
                int nOrder = q.GetFileOrder(o.FileID);
				DateTime dt = q.GetFileCashLetterDate(o.FileID);

                log.LogInformationMessage("Converting to ECP...");

                // Reads the source with the encoding and byte order
                // options above.
                string strNewFile = this.ConvertToECP(o, filename, o.ECPDestinationFolder, x9Type, x9ByteOrder, dt, nOrder);
                // Reached only on success, so failed conversions are logged without a duration.
                log.Benchmark = b.Duration;
                log.LogInformationMessage(String.Format("Converted to ECP file {0}", strNewFile));

            }
            catch (Exception ex)
            {
                // Failures end here and are not rethrown; the caller sees only false.
                bRet = false;
                log.LogErrorMessage(ex, "Error converting to ECP");
            }

            return bRet;
        }
    }
}
