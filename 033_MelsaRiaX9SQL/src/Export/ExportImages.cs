/*
 * Turns X9 data into image files in two ways: pulling front and rear TIFF images out of the files
 * exported for a cash letter date, and archiving item images as a pipe-delimited listing plus one
 * multipage TIFF per item. ExtractImages clears the target folder with SetupImageFolder, then runs
 * ExtractImagesFromFile on each exported file, which converts it to an NSF index and slices images
 * out of the binary it names. ArchiveImages checks its inputs, fetches the items, hands them to
 * ArchiveImagesFromList, then logs the result and emails admins on failure. The only instance
 * state is the deleteFiles flag, set through DeleteFile, which decides whether the NSF index is
 * removed after extraction.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9Lib;
using MelsaRia.X9SQL.Database;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Query;
using AmpLibNetClasses;

namespace MelsaRia.X9SQL.Export
{
    class ExportImages
    {
        /// <summary>
        /// Used as the subject of every admin notification sent from ArchiveImages.
        /// </summary>
        public const string EmailSubject = "Archive Images";
        /// <summary>
        /// Defaults to false, so the NSF index file is kept unless DeleteFile is set to true before
        /// extraction.
        /// </summary>
        bool deleteFiles;

        #region Properties
        public bool DeleteFile
        {
            set
            {
                deleteFiles = value;
            }
        }
        #endregion

        /// <summary>
        /// Removes a file if present and swallows any error, so a locked or vanished file never
        /// stops the caller.
        /// </summary>
        void Delete(string file)
        {
            if (File.Exists(file))
            {
                try
                {
                    File.Delete(file);
                }
                catch (Exception)
                {
                    //let it go
                }
            }
        }

        /// <summary>
        /// Extracts images from the files exported with the configured cash letter date.
        /// </summary>
        public void ExtractImages(ExportOptions o)
        {
            var conn = new ConnectionInfo(X9Settings.ConnectionString);
            // Runs before the try block, so an authorization failure reaches the caller instead of
            // being logged or clearing the processing flag.
            X9Settings.CheckAuthorization();//throws
            var dbLogger = new DBLogger();
            dbLogger.AuditType = EAuditType.Export;

            // Every failure below lands in the single catch, and the finally clears the processing
            // flag for o.FileID whether extraction succeeded or not; the null guard there matches
            // the null check at the top of the block.
            try
            {
                if (o == null)
                    throw new Exception("Export options is null.");
                dbLogger.FileID = o.FileID;
                dbLogger.ForceTechyInfo = true;
                dbLogger.TechyInfo = string.Format("Folder:{0}", o.ExtractImageFolder);
                Benchmark benchmark = new Benchmark();
                SetupImageFolder(o);

                var query = new FileDetailQuery() { Conn = conn };
                var files = query.GetFiles(o.ExtractCashLetterDate, true);
                // An empty result is turned into an exception so it is logged as an error rather
                // than passing silently.
                if (files.Count == 0)
                    throw new Exception(string.Format("No files have been exported with the cash letter date of {0}", o.ExtractCashLetterDate.ToShortDateString()));
                foreach (var file in files)
                {
                    // A failed extraction leaves the file unflagged and keeps its export file.
                    if (!ExtractImagesFromFile(file.ExportFileName, o))
                        continue;
                    //Update file detail record - image extraction complete
                    X9Update.UpdateFile(conn, file.FileID, null, null, null, bImagesExported: true, bIsProcessing: false);
                    // Runs only after the record is flagged; if this delete throws, the outer
                    // catch ends the loop and later files are not processed.
                    File.Delete(file.ExportFileName);
                }
            }
            catch (Exception ex)
            {
                dbLogger.LogErrorMessage(ex);
            }
            finally
            {
                //Clear must process flag
                if (o != null)
                    X9Update.UpdateFile(conn, o.FileID, null, null, null, null, bIsProcessing: false);
            }
        }

        /// <summary>
        /// Sets up the end user configured folder and clears the files in its subfolders
        /// </summary>
        void SetupImageFolder(ExportOptions o)
        {
            // An empty or null folder setting fails fast; a missing folder is created instead.
            if (string.IsNullOrEmpty(o.ExtractImageFolder))
                throw new Exception("Extract Image Folder is not configured.");
            if (!Directory.Exists(o.ExtractImageFolder))
            {
                Directory.CreateDirectory(o.ExtractImageFolder);
            }

            //Delete files in subfolders
            string[] dirs = Directory.GetDirectories(o.ExtractImageFolder);
            // Only files sitting directly inside each immediate subfolder are deleted; files in
            // the top folder, deeper folders and the subfolders themselves stay.
            foreach (string dir in dirs)
            {
                string[] oldfiles = Directory.GetFiles(dir);
                foreach (string file in oldfiles)
                {
                    File.Delete(file);
                }
            }
        }

        /// <summary>
        /// Convert each X9 file to NSF and extract the images
        /// </summary>
        bool ExtractImagesFromFile(string srcFile, ExportOptions o)
        {
            // Each file gets its own logger, so its subject and benchmark do not mix with the
            // caller's audit entry.
            DBLogger dblogger = new DBLogger();
            bool isOK = true;
            try
            {
                Benchmark benchmark = new Benchmark();
                dblogger.Subject = "Extract Images " + Path.GetFileName(srcFile);

                IX9Lib x9 = new X9Lib.X9Lib();
                x9.WorkingDirectory = o.WorkFolder;

                // Any result other than NoError throws, which the catch turns into a false return
                // so the caller keeps this file's export.
                X9Result result = x9.ConvertToNsfBlob(srcFile);
                if (result != X9Result.NoError)
                    throw new Exception("Error converting to nsf blob. " + result.ToString());

                if (!Directory.Exists(o.ExtractImageFolder))
                {
                    throw new Exception("Directory does not exist. " + o.ExtractImageFolder);
                }

                // The index is read from the work folder under the source file name plus ".nsf",
                // for example "abc.x9" becomes "abc.x9.nsf".
                var nsffile = Path.GetFileName(srcFile) + ".nsf";
                var nsfpath = Path.Combine(o.WorkFolder, nsffile);
                string lineOfText;
                TextReader reader = new StreamReader(nsfpath);
                lineOfText = reader.ReadLine();
                // An empty index file skips all slicing, yet the method still logs success and
                // returns true.
                if (lineOfText != null)
                {//get filename of binary file 1st line
                    var parsed = lineOfText.Split(',');
                    //< filename >, < binary filename > 1, < binary start bytes > 1, < binary num bytes > 1, {< cash ltr junk >,}(possibly repeating)
                    var binFileName = parsed[1].Trim('"');
                    var binary = new x9MemStream(binFileName);

                    while ((lineOfText = reader.ReadLine()) != null)
                    {
                        long startFirstPos = 0;
                        long sizeFirstFile = 0;
                        long startSecondPos = 0;
                        long sizeSecondFile = 0;

                        parsed = lineOfText.Split(',');

                        // Fields 3 and 4 are the first image's offset and length and fields 6 and
                        // 7 the second's; a line with too few fields throws an index error, which
                        // the catch handles like the bad-format case.
                        bool parseOk = long.TryParse(parsed[3], out startFirstPos);
                        parseOk &= long.TryParse(parsed[4], out sizeFirstFile);
                        parseOk &= long.TryParse(parsed[6], out startSecondPos);
                        parseOk &= long.TryParse(parsed[7], out sizeSecondFile);
                        if (parseOk == false)
                            throw new Exception("Bad NSF format");

                        string filename = parsed[27].Trim(new[] { ' ', '"' });
                        // Keeps the last nine characters and uses the final one as the subfolder,
                        // so "123456789012" becomes "456789012" in folder "2"; an empty name makes
                        // the Substring below throw and fails the whole file.
                        if (filename.Length > 9)
                            filename = filename.Substring(filename.Length - 9);
                        var folder = filename.Substring(filename.Length - 1);

                        var newfolder = Path.Combine(o.ExtractImageFolder, folder);

                        // Each image is read from its absolute offset in the shared binary stream,
                        // so the order of lines in the index does not matter.
                        binary.Position = startFirstPos;
                        var filea = new byte[sizeFirstFile];
                        binary.Read(filea, 0, (int)sizeFirstFile);
                        // The two images of an item are written as name-1.tif and name-2.tif in
                        // the same single-character subfolder.
                        var output1 = new x9MemStream(Path.Combine(newfolder, filename + "-1.tif"), sizeFirstFile);
                        output1.Write(filea, 0, (int)sizeFirstFile);
                        output1.Close();

                        binary.Position = startSecondPos;
                        var fileb = new byte[sizeSecondFile];
                        binary.Read(fileb, 0, (int)sizeSecondFile);
                        var output2 = new x9MemStream(Path.Combine(newfolder, filename + "-2.tif"), sizeSecondFile);
                        output2.Write(fileb, 0, (int)sizeSecondFile);
                        output2.Close();
                    }
                    binary.Close();
                }
                reader.Close();
                // Only the NSF index is removed here; the binary it refers to is left alone.
                if (deleteFiles)
                {
                    Delete(nsfpath);
                }

                dblogger.Benchmark = benchmark.Duration;
                dblogger.LogInformationMessage("Exported images from file");
            }
            catch (Exception)
            {
                // The exception itself is not passed to the logger, so only the generic message is
                // recorded.
                isOK = false;
                dblogger.LogErrorMessage("Error extracting images from file");
            }
            return isOK;
        }


        /// <summary>
        /// A null fileID makes the lifted comparison false, so the flags decide: (null, true,
        /// false) gives "Payed Items" and (null, false, false) gives "Returned Items" because
        /// forPayed is checked first.
        /// </summary>
        public static string GetArchiveType(long? fileID, bool forPayed, bool forReturned)
        {
            if (fileID > 0)
                return "File";
            if (forPayed && forReturned)
                return "All Items";
            if (!forPayed)
                return "Returned Items";
            return "Payed Items";
        }

        /// <summary>
        /// Archive Images for a single file or all items in a cash letter business date range
        /// Returns number of items considered for archive - including those that have been archived already.
        /// </summary>
        public int ArchiveImages(ExportOptions o, long? fileID, bool forPayed, bool forReturned)
        {
            int cnt = 0;
            DBLogger dblogger = new DBLogger();
            dblogger.AuditType = EAuditType.Export;

            try
            {
                if (o == null)
                    throw new Exception("Export options is not set");
                // Dates are needed only when no file is given; any fileID value, even zero, skips
                // this check, though zero is then treated as a date-range archive below.
                if (!fileID.HasValue)
                {
                    if (!o.StartDate.HasValue || !o.EndDate.HasValue)
                        throw new Exception("Both start and end date must be set");
                }

                // The subject is set only for positive IDs, giving log readers a file name to go
                // by.
                if (fileID > 0)
                {//get some file info 
                    ConnectionInfo info = new ConnectionInfo();
                    dblogger.Subject = "Archive Images for " + FileHelper.GetFileName(o.FileID, info); //ease of use identifier
                }
                var benchmark = new Benchmark();
                var archiveType = GetArchiveType(fileID, forPayed, forReturned);
                var options = DbCommon.GetOptions(X9Settings.ConnectionString);
                // This path goes into the TechyInfo text only; the listing file is written by
                // ArchiveImagesFromList under its own name in the export folder.
                var csv = Path.Combine(X9Settings.WorkFolder, string.Format("ImageArchive_{0}_{1}.csv", DateTimeEx.ToYYYYMMDD(DateTime.Now), DateTimeEx.ToHHMMSS(DateTime.Now)));

                dblogger.FileID = fileID;
                dblogger.TechyInfo = string.Format("ArchiveType:{0} From:{1} To:{2} csv:{3} FileID:{4}"
                    , archiveType, o.StartDate, o.EndDate, csv, fileID);
                dblogger.ForceTechyInfo = true;
                List<ImageArchiveItemInfo> archivelist = DbItemExport.GetImageArchiveItems(options, fileID, o.StartDate, o.EndDate, forPayed, forReturned);
                // The count is taken before archiving, so it is returned even when
                // ArchiveImagesFromList throws and the catch below runs.
                cnt = archivelist.Count();
                dblogger.LogTechyMessage(string.Format("Retrieved {0} items to archive images", cnt));
                if (cnt > 0)
                {//archive images
                    // Reached only with at least one item, which ArchiveImagesFromList needs
                    // because it reads the first item.
                    var archived = ArchiveImagesFromList(archivelist, o);
                    dblogger.Benchmark = benchmark.Duration;
                    if (archived)
                        dblogger.LogInformationMessage(string.Format("Successfully archived {0} items for {1}"
                            , cnt, archiveType));
                    else
                    {
                        dblogger.LogErrorMessage(string.Format("Unable to archive all {0} for {1}"
                            , cnt, archiveType));
                        // The admin email carries the error just logged, taken from LastMessage.
                        Notification.ErrorAdminOnly(EmailSubject, dblogger.LastMessage); //email admins
                    }
                }
                else
                    dblogger.LogInformationMessage(string.Format("No images to archive for {0}"
                        , archiveType));
            }
            catch (Exception ex)
            {
                dblogger.LogErrorMessage(ex, "Error archiving images");
                Notification.ErrorAdminOnly(ex, EmailSubject, dblogger.LastMessage); //email admins
            }
            return cnt;
        }

        private static bool ArchiveImagesFromList(List<ImageArchiveItemInfo> archivelist, ExportOptions o)
        {
            bool isArchived = true;
            var amplib = new AmpLibNet();
            DBLogger dblogger = new DBLogger();
            DateTime dt = DateTime.Now;

            string exportfolder;
            // The first item alone decides the folder for the whole list: no return date means
            // in-clearing items, otherwise returned items.
            bool isInclearingItemExport = archivelist.First().ReturnDateTime == null; //The ReturnDateTime field is not set for selected In-clearing items for export 
            if (isInclearingItemExport)
                exportfolder = Path.Combine(o.ExtractImageFolder, "InclearingItemExport");
            else
                exportfolder = Path.Combine(o.ExtractImageFolder, "ReturnItemExport");
             // Images go in an "images" subfolder beside the listing file.
             string imagesfolder = Path.Combine(exportfolder, "images");
            try
            {
                if (!Directory.Exists(exportfolder))
                {//Create folder if not exists
                    Directory.CreateDirectory(exportfolder);
                }
                if (!Directory.Exists(imagesfolder))
                {//Create folder if not exists
                    Directory.CreateDirectory(imagesfolder);
                }
            }
            catch (Exception ex)
            {//Unable to create folder
                dblogger.LogErrorMessage(ex, "Error creating image archive export folders");
                isArchived = false;
                throw new Exception("Error creating image archive export folders " + ex.Message);
            }

            //Create export csv in it along with images folder
            string exportfilename = "export_" + dt.ToString("yyyyMMdd") + "_" + dt.ToString("hhmmss") + ".csv";
            // The listing is named export_ followed by date, underscore and time, with a .csv
            // extension, inside the chosen export folder.
            string exportpath = Path.Combine(exportfolder, exportfilename);
            StreamWriter sw;
            try
            {
                sw = new StreamWriter(exportpath);
                foreach (ImageArchiveItemInfo archive in archivelist)
                {
                    // Each line holds business date, tracer sequence without leading zeros,
                    // account (TruncateRight 15), check number (TruncateRight 9), amount, return
                    // code, return date or empty, and the image path, separated by "|".
                    StringBuilder sb = new StringBuilder();

                    //csv values
                    DateTime cashltrBusDate = archive.CashLetterBusinessDate;
                    sb.AppendFormat("{0}{1}", cashltrBusDate.ToString("yyyyMMdd"), "|");
                    sb.AppendFormat("{0}{1}", archive.TracerSequenceNum.RemoveLeadingZeros(), "|");
                    sb.AppendFormat("{0}{1}", archive.AccountNumber.RemoveLeadingZeros().TruncateRight(15), "|");
                    sb.AppendFormat("{0}{1}", archive.CheckNumber.RemoveLeadingZeros().TruncateRight(9), "|");

                    // The amount goes through its string form to a double and is printed with two
                    // decimals, so 12.5 becomes "12.50".
                    double amt = Convert.ToDouble(archive.ItemAmount.ToString());
                    sb.AppendFormat("{0}{1}", amt.ToString("0.00"), "|");
                    sb.AppendFormat("{0}{1}", archive.CatalystReturnCode, "|"); //CatalystReturnCode for Catalyst 

                    if (archive.ReturnDateTime == null)
                        sb.AppendFormat("{0}{1}", "", "|");
                    else
                    {
                        var returndt = (DateTime)archive.ReturnDateTime;
                        sb.AppendFormat("{0}{1}", returndt.ToString("yyyyMMdd"), "|");
                    }
                    // The image name keeps the tracer sequence as stored, unlike the listing field
                    // that drops leading zeros.
                    string imgfilename = cashltrBusDate.ToString("yyyyMMdd") + "_" + archive.TracerSequenceNum.ToString() + ".tif";
                    string imgfilepath = Path.Combine(imagesfolder, imgfilename);
                    sb.AppendFormat("{0}", imgfilepath);

                    sw.WriteLine(sb);

                    //Read and create tif file in it
                    try
                    {
                        //Create multipage tif file using AmpLib
                        string X9Filename = archive.FullFileName;
                        // Front and rear image bytes are read from the source X9 file by the
                        // stored offset and length of each.
                        byte[] front = X9File.GetImageFromFile(X9Filename, Convert.ToInt64(archive.FrontImageDataIndex.ToString()), Convert.ToInt32(archive.FrontImageDataLength.ToString()));
                        byte[] back = X9File.GetImageFromFile(X9Filename, Convert.ToInt64(archive.RearImageDataIndex.ToString()), Convert.ToInt32(archive.RearImageDataLength.ToString()));
                        int success = 0;

                        // Each AmpLib step runs only while the previous returned 0, so the first
                        // non-zero code is kept and reported.
                        success = amplib.LoadImageFromMemory(ref front, "", "", 0);
                        if (success == 0)
                            success = amplib.SaveImage(imgfilepath, "B=1", "");

                        if (success == 0)
                            success = amplib.LoadImageFromMemory(ref back, "", "", 0);
                        // The second save targets the same path with AB=1, which is how the code
                        // builds the two-page file named in its messages.
                        if (success == 0)
                            success = amplib.SaveImage(imgfilepath, "AB=1", ""); //AB=1
                        if (success != 0)
                        {
                            dblogger.LogErrorMessage("Amplib error = " + success, "Amplib Error creating Image Mulipage TIFF file");
                            throw new Exception("Amplib Error creating Image Multipage TIFF file. Amplib returns =  " + success);
                        }
                    }
                    catch (Exception ex)
                    {
                        dblogger.LogErrorMessage(ex, "Error creating Image Multipage TIFF file");
                        // Rethrowing stops the whole archive at the first failed item, and the
                        // outer catch wraps the message again, so it reads "Error creating Image
                        // Archive Export CSV file Error creating Image Multipage TIFF file ...".
                        throw new Exception("Error creating Image Multipage TIFF file " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                dblogger.LogErrorMessage(ex, "Error creating Image Archive Export CSV file");
                throw new Exception("Error creating Image Archive Export CSV file " + ex.Message);
            }
            // Reached only when every item succeeded; closing the writer flushes the listing lines
            // to disk.
            sw.Close();
            return isArchived;
        }
    }
}
