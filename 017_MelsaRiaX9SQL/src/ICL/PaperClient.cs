/*
 * Records a hand-captured paper item in the database as an X9.37-style item record that sits under
 * a per-day paper file. PaperItemInfo carries the captured data in. AddPeliminaryPaperItem
 * validates it, calls GetPaperIDs to reuse or create today's file, cash letter and bundle records,
 * then saves an item record beneath the bundle and flags it as paper capture through X9ItemClient.
 * The static name helpers build image and raw capture file names from a sequence number, either
 * through X9Archive or from a fixed pattern that includes the user ID. Exceptions inside the two
 * database methods go to HandleException, which tags them with the manual paper capture audit
 * type, and the methods then return false.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Tasks;

using System;
using System.IO;

namespace MelsaRia.X9SQL.ICL
{
    /// <summary>
    /// Carries one captured item into AddPeliminaryPaperItem. IsReturn starts true, so ReturnRef
    /// must be set unless the caller clears IsReturn. User and ItemIdentifier start as fresh
    /// objects rather than null.
    /// </summary>
    public class PaperItemInfo
    {
        public byte[] FrontImage { get; set; }
        public byte[] RearImage { get; set; }
        public string FrontImageFileName { get; set; }
        public string RearImageFileName { get; set; }

        public string RawFrontImageFileName { get; set; }
        public string RawRearImageFileName { get; set; }
        public string RawMicrFileName { get; set; }

        public bool IsReturn { get; set; } = true;

        public string OnUs { get; set; }
        public string AuxOnUs { get; set; }
        public string EPC { get; set; }
        public string RoutingNum { get; set; }
        public decimal? ItemAmount { get; set; }

        public long? ReturnRef { get; set; }
        public char? ReturnReason { get; set; }
        public UserInfo User { get; set; } = new UserInfo();
        public DateTime? BusinessDate { get; set; }

        public string EndoringSeqNum { get; set; }
        public string DepositAccountNum { get; set; }
        public string SourceGeneralLedger { get; set; }
        public bool? DoGLAdjustment { get; set; }

        public ItemIdentifier ItemIdentifier { get; set; } = new ItemIdentifier();

        public bool ImagesOnDisk { get; set; }

        public bool? GenerateLetter { get; set; }
        public string InformationNote { get; set; }

        public string PaperCaptureFileName { get; set; }

        public ERoutingRule RoutingRule { get; set; }
        public bool Add26 { get; set; } = false;
        public bool Add28 { get; set; } = false;
        public int? CarConf { get; set; } = null;
        public int? MicrConf { get; set; } = null;

    }

    public class ElleDexClient
    {
        /// <summary>
        /// Recomputed on each read from the current local time: PAP_ followed by a two-digit month
        /// and a two-digit day, e.g. month 9, day 3 gives PAP_0903.
        /// </summary>
        public static string TodayFileName
        { get { return "PAP_" + DateTime.Now.ToString("MMdd"); } }

        public static string ImageFileName(long? rrn, bool isFront)
        {
            var x9a = new X9Archive();
            x9a.CurrentImage.IsFront = isFront;
            // FrontImage's getter sets IsFront to true and returns the shared CurrentImage, so the
            // RRN lands on the one image object; which side the returned name has is decided by
            // which getter the branch below reads.
            x9a.FrontImage.Item.RRN = rrn;
            if (isFront)
                return x9a.FrontImage.ImageFileName;
            return x9a.RearImage.ImageFileName;
        }

        public static string ImageFileName(string seq, bool isFront)
        {
            if (seq == null)
                throw new System.Exception("Sequence is not set");
            // A throwaway task that carries only the sequence number; passing a null folder makes
            // FrontFileName and RearFileName return the bare file name.
            var t = new ItemLoadTask();
            t.SequenceNum = seq;
            if (isFront)
                return FrontFileName(null, t);
            return RearFileName(null, t);
        }

        /// <summary>
        /// The raw MICR, front and rear names follow the pattern sequence_user_suffix, e.g.
        /// sequence 123 and user 7 give 123_7_micr.txt. imageFolder is not checked here, so a null
        /// folder makes Path.Combine throw.
        /// </summary>
        public static string RawMicrFileName(string imageFolder, ItemLoadTask t)
        {
            var fn = $"{t.SequenceNum}_{t.UserID}_micr.txt";
            return System.IO.Path.Combine(imageFolder, fn);
        }

        public static string FrontFileName(string imageFolder, ItemLoadTask t)
        {
            // The nested initializer CurrentImage = { IsFront = true } sets the flag on the image
            // the constructor already created instead of replacing it; BusinessDate and
            // SequenceNum are passed on to that image's storage and item.
            var arch = new X9Archive()
            {
                BusinessDate = System.DateTime.Now,
                SequenceNum = t.SequenceNum,
                CurrentImage = { IsFront = true }
            };
            var p = arch.KeyName;
            var fn = arch.CurrentImage.ImageFileName;
            if (string.IsNullOrEmpty(imageFolder))
                return fn;
            return System.IO.Path.Combine(imageFolder, fn);
        }

        public static string RawFrontFileName(string imageFolder, ItemLoadTask t)
        {
            var fn = $"{t.SequenceNum}_{t.UserID}_front.jpg";
            return System.IO.Path.Combine(imageFolder, fn);
        }

        /// <summary>
        /// Same steps as FrontFileName, with IsFront set to false.
        /// </summary>
        public static string RearFileName(string imageFolder, ItemLoadTask t)
        {
            var arch = new MelsaRia.X9SQL.ICL.X9Archive()
            {
                BusinessDate = System.DateTime.Now,
                SequenceNum = t.SequenceNum,
                CurrentImage = { IsFront = false }
            };
            var p = arch.KeyName;
            var fn = arch.CurrentImage.ImageFileName;
            if (string.IsNullOrEmpty(imageFolder))
                return fn;
            return System.IO.Path.Combine(imageFolder, fn);
        }

        public static string RawRearFileName(string imageFolder, ItemLoadTask t)
        {
            var fn = $"{t.SequenceNum}_{t.UserID}_rear.jpg";
            return System.IO.Path.Combine(imageFolder, fn);
        }

        /// <summary>
        /// Copies the default database options, sets the audit type to manual paper capture and
        /// hands the exception and message to DbCommon.HandleException.
        /// </summary>
        static void HandleException(System.Exception ex, string msg = "")
        {
            var sqlOptions = DbCommon.GetOptions();
            sqlOptions.AuditType = EAuditType.ManualPaperCapture;
            DbCommon.HandleException(ex, sqlOptions, msg);
        }

        /// <summary>
        /// Use to first create a forward item to represent paper item
        /// </summary>
        /// <param name="info"></param>
        /// <param name="iid"></param>
        /// <returns></returns>
        public static bool AddPeliminaryPaperItem(PaperItemInfo info, out ItemIdentifier iid)
        {
            // bRtn turns true only when Save succeeds; any exception before that ends in the catch
            // and leaves it false.
            var bRtn = false;
            iid = new ItemIdentifier();
            var sqlOptions = DbCommon.GetOptions();
            var log = new DBLogger();
            try
            {
                log.AuditType = EAuditType.ManualPaperCapture;
                var lo = new LoadOptions();
                lo.WorkFolder = X9Settings.WorkFolder;
                lo.WaitBetweenRetriesMs = 1000;
                // Because IsReturn defaults to true, a forward item needs either IsReturn set to
                // false or a ReturnRef; the exception thrown here is caught below, not passed to
                // the caller.
                if (info.IsReturn)
                {
                    if (!info.ReturnRef.HasValue)
                        throw new System.Exception("ReturnRef is not set");
                }
                log.Subject = info.EndoringSeqNum;
                var dt = System.DateTime.Now;
                // Reuses today's paper file, cash letter and bundle if they exist, or creates
                // them; only bundleID is used below.
                if (!GetPaperIDs(info, out var fileID, out var clID, out var bundleID, out var fn, out var bd))
                    throw new System.Exception("Paper file IDs could not be obtained");
                var x25 = new MelsaRia.X9SQL.X937Record25();
                x25.DBConnectionString = X9Settings.ConnectionString;
                x25.LoadOptions = lo;
                // A null bundleID becomes -1 as the parent key.
                x25.ForeignKeyID = bundleID.GetValueOrDefault(-1);
                x25.OnUs = info.OnUs;
                x25.AuxilliaryOnUs = info.AuxOnUs.DefaultIfEmpty("");
                x25.ECEInstitutionItemSequenceNumber = info.EndoringSeqNum.DefaultIfEmpty("");
                // Splits the routing number into its first eight characters and its last one, e.g.
                // 123456780 gives 12345678 and 0.
                x25.PayorBankRoutingNumber = info.RoutingNum.Left(8);
                x25.PayorBankRoutingNumberCheckDigit = info.RoutingNum.Right(1);
                // The amount is scaled to cents here.
                x25.ItemAmount = ((info.ItemAmount ?? 0) * 100).ToString();
                x25.ChannelID = 1;
                x25.ExternalProcessingCode = info.EPC;
                // The record carries no image data: all four image index and length fields are 0.
                x25.FrontImageDataIndex = "0";
                x25.FrontImageDataLength = "0";
                x25.RearImageDataIndex = "0";
                x25.RearImageDataLength = "0";
                x25.ItemCategoryID = (int)X9Settings.DefaultItemCategoryID;

                x25.DocumentationTypeIndicator = "G"; /* must be G to export by Exchange ONLY */
                x25.ItemStatus = EItemStatus.Presented;
                bRtn = x25.Save();
                if (bRtn)
                {
                    // The saved record's ID becomes the forward item ID, and the update then marks
                    // the item as paper capture by this user with no reservation requirement. bRtn
                    // is already true at this point, so if Update throws, the exception is handled
                    // and the method still returns true without deleting the item.
                    iid.ForwardItemID = x25.ID;

                    var client = new X9ItemClient(X9Settings.ConnectionString, iid);
                    var updateInfo = new ItemUpdateExInfo();
                    updateInfo.Reservation = EReservation.NoRequirement;
                    updateInfo.IsPaperCapture = true;
                    updateInfo.PaperCaptureUserID = info.User.UserID;
                    client.Update(updateInfo);
                }
            }
            catch (System.Exception ex)
            {
                HandleException(ex);
            }

            // Runs on every failure path. iid was created at entry, so the null check passes and
            // DbItem.Delete receives whatever ForwardItemID it holds at that point.
            if (!bRtn)
            {
                if (iid != null)
                {
                    log.LogErrorMessage(iid, EAuditType.ManualPaperCapture, null, "Deleting item for failed paper capture");
                    DbItem.Delete(sqlOptions, iid);
                }
            }

            return bRtn;
        }

        /// <summary>
        /// Finds or creates today's paper file, cash letter and bundle, and returns their database
        /// IDs together with today's date as yyyyMMdd.
        /// </summary>
        public static bool GetPaperIDs(
            PaperItemInfo info,
            out long? fileID,
            out long? clID,
            out long? bundleID,
            out string filename,
            out string YYYYMMDD)
        {
            var bRtn = false;
            var sqlOptions = DbCommon.GetOptions();
            var log = new DBLogger();
            // Outputs are given values before the try, so they are assigned on every return path,
            // including when an exception is caught and false is returned.
            fileID = null;
            clID = null;
            bundleID = null;
            filename = "";
            YYYYMMDD = "";
            try
            {
                log.Subject = info.EndoringSeqNum;
                log.AuditType = EAuditType.ManualPaperCapture;
                YYYYMMDD = DateTime.Now.ToYYYYMMDD(); /* format 20120903 */
                var tfn = TodayFileName;
                /* Bundle ID Lead */
                var blid = "PAP" + System.DateTime.Now.ToString("MMdd");
                var bundleIDOnly = "" + blid;
                var use25 = false;
                // When today's records already exist, their IDs are returned at once and nothing
                // is created.
                if (DbFile.GetTodaysPaperFiles(sqlOptions, out fileID, out clID, out bundleID, out filename))
                    return true;
                var lo = new LoadOptions();
                lo.WorkFolder = X9Settings.WorkFolder;
                lo.WaitBetweenRetriesMs = 1000;

                if (use25)
                {
                    var x20 = new MelsaRia.X9SQL.X937Record20();
                    x20.DBConnectionString = X9Settings.ConnectionString;
                    x20.LoadOptions = lo;
                    x20.ForeignKeyID = clID.GetValueOrDefault(-1);
                    x20.BundleID = bundleIDOnly;
                    x20.BundleBusinessDate = YYYYMMDD;
                    x20.BundleCreationDate = YYYYMMDD;
                    x20.Save();
                    var x70 = new MelsaRia.X9SQL.X937Record70();
                    x70.DBConnectionString = X9Settings.ConnectionString;
                    x70.LoadOptions = lo;
                    x70.ForeignKeyID = x20.ID;
                    x70.Save();
                    bundleID = x20.ID;
                }
                else
                {
                    /* Create File */
                    var x01 = new MelsaRia.X9SQL.X937Record01(tfn,
                        "", X9SQL.FileEncodingType.ASCII, 
                        X9SQL.ByteOrderType.Intel, "");
                    // The file header is created with ASCII encoding, Intel byte order, test
                    // indicator T and resend indicator N; its date and time are then copied into
                    // the cash letter and the bundle, so all three agree.
                    x01.DBConnectionString = X9Settings.ConnectionString;
                    x01.LoadOptions = lo;
                    x01.FileCreationDate = YYYYMMDD;
                    x01.FileCreationTime = DateTime.Now.ToHHMMSS();
                    x01.ChannelID = 1;
                    x01.StandardLevel = "03";
                    x01.TestFileIndicator = "T";
                    x01.ResendIndicator = "N";
                    if (!x01.Save())
                        throw new System.Exception("Paper file could not be saved");

                    /* Create CashLetter */
                    var x10 = new MelsaRia.X9SQL.X937Record10();
                    x10.DBConnectionString = X9Settings.ConnectionString;
                    x10.LoadOptions = lo;
                    // Each child takes its parent's ID as ForeignKeyID, and that ID exists only
                    // after the parent's Save, so the order file, cash letter, bundle must be
                    // kept.
                    x10.ForeignKeyID = x01.ID;
                    x10.CashLetterID = blid;
                    x10.CashLetterBusinessDate = x01.FileCreationDate;
                    x10.CashLetterCreationDate = x01.FileCreationDate;
                    x10.CashLetterCreationTime = x01.FileCreationTime;
                    x10.CashLetterRecordTypeIndicator = "I";
                    x10.CashLetterDocumentationTypeIndicator = "G";
                    if (!x10.Save())
                        throw new System.Exception("Paper cash letter could not be saved");

                    /* Create Bundle */
                    var x20 = new MelsaRia.X9SQL.X937Record20();
                    x20.DBConnectionString = X9Settings.ConnectionString;
                    x20.LoadOptions = lo;
                    x20.ForeignKeyID = x10.ID;
                    x20.BundleID = bundleIDOnly;
                    x20.BundleBusinessDate = x01.FileCreationDate;
                    x20.BundleCreationDate = x01.FileCreationDate;
                    if (!x20.Save())
                        throw new System.Exception("Paper bundle could not be saved");
                    // The bundle control under the bundle, the cash letter control (90) under the
                    // cash letter and the file control (99) under the file complete the structure.
                    var x70 = new MelsaRia.X9SQL.X937Record70();
                    x70.DBConnectionString = X9Settings.ConnectionString;
                    x70.LoadOptions = lo;
                    x70.ForeignKeyID = x20.ID;
                    x70.Save();

                    /* Create CL Control */
                    var x90 = new MelsaRia.X9SQL.X937Record90();
                    x90.DBConnectionString = X9Settings.ConnectionString;
                    x90.LoadOptions = lo;
                    x90.ForeignKeyID = x10.ID;
                    x90.Save();

                    /* Create File Control */
                    var x99 = new MelsaRia.X9SQL.X937Record99();
                    x99.DBConnectionString = X9Settings.ConnectionString;
                    x99.LoadOptions = lo;
                    x99.ForeignKeyID = x01.ID;
                    x99.Save();

                    // Save as long variables, not querying index
                    fileID = x01.ID;
                    clID = x10.ID;
                    bundleID = x20.ID;
                } /* end else */

                bRtn = true;
            }
            catch (System.Exception ex)
            {
                // Any failure in the chain above is logged through HandleException and reported as
                // false.
                HandleException(ex);
            }
            return bRtn;
        }
    }
}
