/*
 * Prepares and prints notification letters for returned items, and prints image replacement
 * documents (IRDs) on demand. PrepareLetters and PrintLetters call GetLetters to load letter
 * records, either for a window of dates from the export options or for one file or return item.
 * PrepareLetter looks up the account balance when needed to pick the overdrawn or non-overdrawn
 * letter type. It then renders the letter image, embeds it in a one-item X9 file and turns that
 * file, or the redeposit letter data, into a PDF through LetterToPdf. PrintLetter later sends the
 * prepared X9 file to the printer for that letter type. Each per-letter method writes the status
 * it reached back through X9Item.UpdateAccount in a finally block, and the static LastRootName and
 * letterLock are shared by every instance in the process.
 */
using System;
using MelsaRia.IRDPrint.Formatters;
using MelsaRia.IRDPrint.OutputDevices;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using MelsaRia.IRDPrint;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using ReturnNotificationData = MelsaRia.X9SQL.Reports.ReturnNotificationData;
using X9File = MelsaRia.X9SQL.ICL.X9File;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// Letter and IRD workflows that run against the database connection held in Conn; every X9File
    /// and X9Item built here is given that connection.
    /// </summary>
    public class X9Letters
    {
        /// <summary>
        /// Shared by all instances. PrepareLetter holds it while it renders the letter image,
        /// builds the X9 file and creates the PDF, so only one letter in the process is inside
        /// those steps at a time.
        /// </summary>
        private static object letterLock = new object();

        /// <summary>
        /// Root name most recently handed out by PrepareLetter. The next letter waits until its
        /// timestamped root name differs from this value. The name has one-second resolution, so
        /// two letters with the same code and access number in the same second would otherwise get
        /// the same PDF name.
        /// </summary>
        public static string LastRootName { get; set; } = null;

        public ConnectionInfo Conn { get; set; }

        /// <summary>
        /// Uses a ConnectionInfo built with no arguments.
        /// </summary>
        public X9Letters()
        {
            Conn = new ConnectionInfo();
        }

        /// <summary>
        /// Builds Conn from the given connection string.
        /// </summary>
        public X9Letters(string strConnection)
        {
            Conn = new ConnectionInfo(strConnection);
        }

        /// <summary>
        /// Checks authorization, then builds an X9File on Conn tagged with o.FileID and writes
        /// strOutputFileName. Failure is reported through the returned object's LastOperationResult
        /// rather than thrown, so callers must compare it with ResultCode.Success, and they dispose
        /// the file themselves.
        /// </summary>
        public X9File GenerateX937FileFromDB(ExportOptions o, string strOutputFileName)
        {
            X9Settings.CheckAuthorization();

            var x9First = new X9File();

            var x9 = new X9File(Conn);
            x9.FileID = o.FileID;
            x9.LastOperationResult = x9.GenerateX937FileFromDB(o, strOutputFileName);
            return x9;
        }

        /// <summary>
        /// Writes one status onto every letter of every account of each item in the list, with one
        /// UpdateAccount call per letter and no reservation requirement. Failures are logged, not
        /// thrown, so updates made before a failure stay in place.
        /// </summary>
        private void SetLetterStatus(List<Query.ItemDetail> list, ELetterStatus status)
        {
            var logger = new DBLogger();
            logger.AuditType = EAuditType.LetterGen;
            try
            {
                for (int i = 0; i < list.Count; i++)
                {
                    // Checked once per item, not per letter. When stopping it returns at once,
                    // leaving later items unchanged and skipping the summary log line.
                    if (X9Settings.Stopping)
                        return;
                    var detail = list[i];
                    var item = new X9Item(Conn, detail.ItemIdentifier);
                    foreach (var account in detail.ItemAccounts)
                    {
                        foreach (var letter in account.Letters)
                        {
                            var update = new ItemAccountInfo();
                            update.Reservation = EReservation.NoRequirement;
                            update.ItemAccountID = account.ItemAccountID;
                            update.UpdateLetterInfo.AccountLetterID = letter.AccountLetterID;
                            update.UpdateLetterInfo.LetterStatus = status;
                            item.UpdateAccount(update);
                        }
                    }
                }
                logger.LogInformationMessage("Set letter statuses to " + status.ToString());
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage(ex, $"Error setting letter status to {status}");
            }
        }

        /// <summary>
        /// Turns the export options and redo arguments into a notification-letter query. It never
        /// throws: any error is logged, an error notification is raised, and the list is returned
        /// empty.
        /// </summary>
        public List<NotificationLetterInfo> GetLetters(ExportOptions o, bool redoAll, ELettersToProcess lettersToProcess, List<ELetterStatus> redoStatuses, long? redoFileID, long? redoReturnItemID)
        {
            var logger = new DBLogger();
            logger.AuditType = EAuditType.LetterGen;
            var list = new List<NotificationLetterInfo>();
            try
            {
                if (o == null)
                {
                    // Thrown into the catch below, so null options give an empty list plus a
                    // logged error instead of an exception to the caller.
                    throw new Exception("Export options is null.");
                }
                var opt = DbCommon.GetOptions();
                // Gives this query a 1200-second (20-minute) command timeout.
                opt.CommandTimeout = 1200;
                // Letter type filter. Type1AndType2 asks for TBD, overdrawn and non-overdrawn
                // letters, and Type3 asks for redeposit letters. Any other value passes an empty
                // list to the query.
                var lt = new List<ELetterType>();
                if (lettersToProcess == ELettersToProcess.Type1AndType2)
                {
                    lt.Add(ELetterType.TBDLetter);
                    lt.Add(ELetterType.OverdrawnLetter);
                    lt.Add(ELetterType.NonOverdrawnLetter);
                }
                else if (lettersToProcess == ELettersToProcess.Type3)
                {
                    lt.Add(ELetterType.RedepositLetter);
                }
                DateTime? nullDate = null;
                // The status filter is passed only on a normal run: redoAll false and neither ID
                // positive. For example, redoAll false and redoFileID 42 send null instead of
                // redoStatuses, as does redoAll true with no IDs.
                var redoList = !redoAll 
                    && !(redoFileID.GetValueOrDefault() > 0)
                    && !(redoReturnItemID.GetValueOrDefault() > 0) 
                    ? redoStatuses 
                    : null;

                // Redoing a specific file or return item (positive ID) sends null for both date
                // bounds. Otherwise the window runs from BusinessDaysAgoStartDate to
                // DaysAgoEndDate of the options.
                var startDate = (redoFileID.GetValueOrDefault() > 0) || (redoReturnItemID.GetValueOrDefault() > 0) 
                    ? nullDate 
                    : o.BusinessDaysAgoStartDate;
                
                var endDate = (redoFileID.GetValueOrDefault() > 0 || redoReturnItemID.GetValueOrDefault() > 0) 
                    ? nullDate 
                    : o.DaysAgoEndDate;

                list = DbAccountLetter.GetNotificationLetters(opt, lt, redoList, startDate, endDate, redoFileID, redoReturnItemID);
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage(ex, "Error retieving items for letter generation.");
                Notification.Error(ex, "Notification Letters", logger.LastMessage, false);
            }
            return list;
        }

        /// <summary>
        /// Prepares every eligible letter and returns how many reached Prepared. Each letter gets
        /// up to three PrepareLetter attempts. A summary log and notification follow unless the run
        /// targets a return item.
        /// </summary>
        public int PrepareLetters(ExportOptions o, bool redoAll, ELettersToProcess lettersToProcess, long? redoFileID, long? redoReturnItemID)
        {
            X9Settings.CheckAuthorization();
            var logger = new DBLogger();
            logger.AuditType = EAuditType.LetterGen;
            int success = 0;
            int error = 0;
            try
            {
                var b2 = new Benchmark();
                // Label used only in log text: "And" in the display string becomes "&" and "All"
                // is removed.
                var lt = lettersToProcess.ToDisplayString().Replace("And", "&").Replace("All", "");
                // Statuses eligible for preparation: waiting, an interrupted Preparing, and the
                // error states set by PrepareLetter and LetterToPdf. Letters already Prepared,
                // Printing or Printed are not reloaded unless GetLetters drops the status filter
                // for a redo.
                var statusList = new List<ELetterStatus>() { ELetterStatus.Waiting, ELetterStatus.Preparing, ELetterStatus.ErrorPreparing, ELetterStatus.ErrorVoidedPDF, ELetterStatus.ErrorVoidedPdfForRedeposit, ELetterStatus.ErrorNoHold, ELetterStatus.ErrorNotAdjusted, ELetterStatus.Error };
                var list = GetLetters(o, redoAll, lettersToProcess, statusList, redoFileID, redoReturnItemID);
                var numLetters = list.Count();
                logger.TechyInfo = $"NumLetters:{numLetters} RedoAll:{redoAll.ToDisplayString()} LettersToProcess:{lettersToProcess} DaysAgo:{o.DaysAgo} FromSubmitDate:{o.BusinessDaysAgoStartDate.ToString()} ToSubmitDate:{o.DaysAgoEndDate.ToString()}";
                logger.ForceTechyInfo = true;
                // An empty first result is queried once more after one second. If the second
                // result is also empty, the method returns 0 with an information log and no
                // notification.
                if (numLetters == 0)
                {
                    System.Threading.Thread.Sleep(1000);
                    list = GetLetters(o, redoAll, lettersToProcess, statusList, redoFileID, redoReturnItemID);
                    numLetters = list.Count();
                    if (numLetters == 0)
                    {
                        logger.LogInformationMessage($"No {lt} notification letters to prepare");
                        return 0;
                    }
                    logger.LogWarningMessage($"First try returned no {lt} notification letters to prepare, but second try worked");
                }

                // A file redo names the file of the first letter in its start message. A redo of a
                // single return item, with no file, logs no start message.
                if (redoFileID.GetValueOrDefault() > 0)
                {
                    logger.LogInformationMessage($"Starting to prepare {numLetters} {lt} notification letters in {list[0].FileName}");
                }
                else if (redoReturnItemID.GetValueOrDefault() <= 0)
                {
                    logger.LogInformationMessage($"Starting to prepare {numLetters} {lt} notification letters");
                }

                var count = 0;
                for (var i = 0; i < list.Count; i++)
                {
                    // Stopping returns 0 even if some letters were already prepared, and it skips
                    // the summary, the notification and disposal of the remaining entries.
                    if (X9Settings.Stopping)
                        return 0;

                    var info = list[i];

                    count++;
                    var b = new Benchmark();

                    var succeeded = false;
                    // Up to three attempts, one second apart. An exception from PrepareLetter is
                    // logged and treated as a failed attempt. The retry warning is also written
                    // after the third failure, just before the error entry.
                    for (var z = 0; z < 3; z++)
                    {
                        b.Start();
                        try
                        {
                            // Redo is true for a file redo or redoAll, but false when only a
                            // return item ID is given.
                            succeeded = PrepareLetter(info, o, redoFileID.GetValueOrDefault() > 0 || redoAll);
                        }
                        catch (Exception ex)
                        {
                            logger.LogErrorMessage(ex, "Error with prepare letter");
                        }
                        if (succeeded)
                            break;

                        logger.Benchmark = b.Duration;
                        logger.LogWarningMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID.Value, $"Retrying prepare for {count} of {numLetters}...");
                        System.Threading.Thread.Sleep(1000);
                    }
                    if (succeeded)
                    {
                        success++;
                        logger.Benchmark = b.Duration;
                        logger.LogItemInformationMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID.Value, $"Prepared notification letter {count} of {numLetters}");
                    }
                    else
                    {
                        error++;
                        logger.Benchmark = b.Duration;
                        logger.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID.Value, $"Error preparing notification letter {count} of {numLetters}");
                    }

                    // Each entry is disposed as soon as it has been handled, whatever the outcome.
                    list[i].Dispose();
                }
                logger.Benchmark = b2.Duration;
                // A full success needs every loaded letter prepared. Notifications are suppressed
                // whenever redoReturnItemID has a value, even 0, and a partial run is still sent
                // through Notification.Success, with an "Incomplete" title.
                if (success == numLetters)
                {
                    logger.LogInformationMessage($"Successfully prepared {numLetters} {lt} notification letters");
                    if (!redoReturnItemID.HasValue)
                    {
                        Notification.Success("Notification Letters Prepared", logger.LastMessage, null, false);
                    }
                }
                else
                {
                    logger.LogWarningMessage($"Prepared {success} of {numLetters} {lt} notification letters");
                    if (!redoReturnItemID.HasValue)
                    {
                        Notification.Success("Notification Letters Incomplete", logger.LastMessage, null, false);
                    }
                }
                list.Clear();
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage(ex, "Error preparing notification letters.");
                if (!redoReturnItemID.HasValue)
                {
                    Notification.Error(ex, "Notification Letters", logger.LastMessage, false);
                }
            }
            return success;
        }

        /// <summary>
        /// Sends prepared letters to their printers and returns how many ended as Printed. Unlike
        /// preparation, there is no per-letter retry and no second query when nothing is found.
        /// </summary>
        public int PrintLetters(ExportOptions o, bool redo, ELettersToProcess lettersToProcess, long? redoFileID, long? redoReturnItemID)
        {
            X9Settings.CheckAuthorization();
            var logger = new DBLogger();
            logger.AuditType = EAuditType.LetterGen;
            int success = 0;
            int error = 0;
            try
            {
                // When redeposit printing is off, an unset letter selection is narrowed to
                // Type1AndType2, so redeposit letters are not loaded.
                if (lettersToProcess == ELettersToProcess.NotSet && !X9Settings.PrintRedepositLetters)
                    lettersToProcess = ELettersToProcess.Type1AndType2;

                var b2 = new Benchmark();
                var lt = lettersToProcess.ToDisplayString().Replace("And", "&").Replace("All", "");
                // An explicit redeposit-only run with redeposit printing off returns 0 before any
                // query.
                if (lettersToProcess == ELettersToProcess.Type3 && !X9Settings.PrintRedepositLetters)
                {
                    logger.LogInformationMessage($"No {lt} notification letters to print");
                    return 0;
                }
                // Only letters that finished preparation, are mid-print, or failed printing are
                // eligible.
                var statusList = new List<ELetterStatus>() { ELetterStatus.Prepared, ELetterStatus.Printing, ELetterStatus.ErrorPrinting };
                var list = GetLetters(o, redo, lettersToProcess, statusList, redoFileID, redoReturnItemID);
                var numLetters = list.Count;
                logger.TechyInfo = $"List count:{list.Count}, NumLetters:{numLetters} RedoAll:{redo.ToDisplayString()} LettersToProcess:{lettersToProcess} DaysAgo:{o.DaysAgo} FromSubmitDate:{o.BusinessDaysAgoStartDate.ToString()} ToSubmitDate:{o.DaysAgoEndDate.ToString()}";
                logger.ForceTechyInfo = true;
                if (list.Count == 0)
                {
                    logger.LogInformationMessage($"No {lt} notification letters to print");
                    return 0;
                }
                // Unlike PrepareLetters, the generic start message is also logged for a single
                // return-item redo.
                if (redoFileID.GetValueOrDefault() > 0)
                {
                    logger.LogInformationMessage($"Starting to print {numLetters} {lt} notification letters in {list[0].FileName}");
                }
                else
                {
                    logger.LogInformationMessage($"Starting to print {numLetters} {lt} notification letters");
                }

                var count = 0;
                for (var i = 0; i < list.Count; i++)
                {
                    if (X9Settings.Stopping)
                        return 0;

                    var info = list[i];
                    var b = new Benchmark();
                    count++;
                    var success1 = ELetterStatus.Error;
                    // PrintLetter reports its outcome as a status rather than an exception. Only
                    // Printed counts as success; any other value, including PrintingSkipped, is
                    // counted and logged as a failure with the status name.
                    success1 = PrintLetter(info, o);
                    if (success1 == ELetterStatus.Printed)
                    {
                        success++;
                        logger.Benchmark = b.Duration;
                        logger.LogItemInformationMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID.Value, $"Printed notification letter {count} of {numLetters}");
                    }
                    else
                    {
                        error++;
                        logger.Benchmark = b.Duration;
                        logger.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID.Value, $"Unable to print notification letter {count} of {numLetters}. {success1}");
                    }
                    list[i].Dispose();
                }
                logger.Benchmark = b2.Duration;
                if (success == numLetters)
                {
                    logger.LogInformationMessage($"Successfully printed {numLetters} {lt} notification letters");
                    if (!redoReturnItemID.HasValue)
                    {
                        Notification.Success("Notification Letters Printed", logger.LastMessage, null, false);
                    }
                }
                else
                {
                    logger.LogWarningMessage($"Printed {success} of {numLetters} {lt} notification letters");
                    if (!redoReturnItemID.HasValue)
                    {
                        Notification.Success("Printing Notification Letters Incomplete", logger.LastMessage, null, false);
                    }
                }
                list.Clear();
            }
            catch (Exception ex)
            {
                logger.LogErrorMessage(ex, "Error printing notification letters.");
                if (!redoReturnItemID.HasValue)
                {
                    Notification.Error(ex, "Notification Letters", logger.LastMessage, false);
                }
            }
            return success;
        }


        /// <summary>
        /// Prepares one letter and returns true only when the status reached Prepared. The status
        /// starts as Preparing and the finally block writes whatever status was reached. A missing
        /// accounting service throws before try, so no status is written in that case.
        /// </summary>
        public bool PrepareLetter(NotificationLetterInfo info, ExportOptions oIn, bool redo)
        {
            var success = false;
            X9Settings.CheckAuthorization();
            var logger = new DBLogger();
            logger.AuditType = EAuditType.LetterGen;
            var svc = X9ServerGlobals.AccountingService;
            if (svc == null)
                throw new Exception("Accounting services not available");

            var item = new X9Item(Conn, info.ItemIdentifier);
            var update = new ItemAccountInfo();
            try
            {
                // Changes below go to this new options object instead of oIn.
                var o = new ExportOptions(oIn);
                o.SpecificItem = info.ItemIdentifier;

                logger.TechyInfo = $"Redo:{redo} {info.LetterType}";
                logger.ForceTechyInfo = true;
                update.ItemAccountID = info.ItemAccountID;
                update.UpdateLetterInfo.AccountLetterID = info.AccountLetterID;
                update.UpdateLetterInfo.LetterStatus = ELetterStatus.Preparing;
                var destinationItemCategoryID = X9Settings.GetBusinessUnit(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);

                decimal closingBalance;
                // && binds tighter than ||, so the balance is looked up for every TBD letter, and
                // for overdrawn or non-overdrawn letters only when the stored balance is null or
                // zero. For example, an overdrawn letter stored at -25 skips the lookup and stays
                // overdrawn, while a non-overdrawn letter stored at 0 is looked up. Redeposit
                // letters never are.
                if (info.LetterType == ELetterType.TBDLetter ||
                    (info.ClosingBalance ?? 0M) == 0 && 
                    (info.LetterType == ELetterType.NonOverdrawnLetter || info.LetterType == ELetterType.OverdrawnLetter))
                {
                    var b = new Benchmark();
                    // The stored balance, or 0, is the starting value passed by ref. A false
                    // return throws, and the catch below turns that into Error, or into Waiting
                    // when the service is down.
                    closingBalance = info.ClosingBalance ?? 0M;
                    if (!svc.GetClosingBalance(item.ItemIdentifier, info.AccountNum, ref closingBalance, false))
                    {
                        throw new Exception("Cannot retreive balance, and the letter will not be generated. Retry letter at a later time.");
                    }
                    b.Stop();
                    // The letter type is set again from the balance: negative gives overdrawn,
                    // zero or positive gives non-overdrawn. It is written to both info and the
                    // update so the record keeps the chosen type.
                    info.LetterType = closingBalance < 0M ? ELetterType.OverdrawnLetter : ELetterType.NonOverdrawnLetter;
                    update.UpdateLetterInfo.LetterType = info.LetterType;
                    update.ClosingBalance = closingBalance;
                    logger.Benchmark = $"SOA:{b.Duration}";
                    logger.LogItemInformationMessage(item.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, $"Closing balance is {closingBalance:C}");
                }
                else
                {
                    closingBalance = info.ClosingBalance ?? 0M;
                }
                var overdrawnAmount = 0M;
                // The overdrawn amount is the size of a negative balance: -125.50 gives 125.50,
                // and any balance of zero or more gives 0.
                if (closingBalance < 0) overdrawnAmount = -1 * closingBalance;

                string letterCode;
                // The code prefixes the file names. A null type is treated as Error and falls to
                // the default code. Redeposit letters without a deposit date get one from the
                // database here.
                switch (info.LetterType ?? ELetterType.Error)
                {
                    case ELetterType.NonOverdrawnLetter:
                        letterCode = "RTNITMLTR01";
                        break;
                    case ELetterType.OverdrawnLetter:
                        letterCode = "RTNITMLTR02";
                        break;
                    case ELetterType.RedepositLetter:
                        letterCode = "RTNITMLTR03";
                        if (!info.DepositDate.HasValue)
                        {
                            var opt = new SqlOptions(X9Settings.ConnectionString, logger);
                            info.DepositDate = DbItem.GetBOFDDepositDate(opt, item.ItemIdentifier);
                        }
                        break;
                    default:
                        letterCode = "RTNITMLTR99";
                        break;
                }
                var strRootName = "";
                // Builds code_date.HH.mm.ss.accessNumber. If it equals the previous root name, the
                // loop sleeps 1.1 seconds so the next second's timestamp differs, trying at most
                // five times. After the fifth try the name is used even if it still matches.
                for (var z = 0; z < 5; z++)
                {
                    var now = DateTime.Now;
                    strRootName = $"{letterCode}_{now.ToYYYYMMDD()}.{now.ToString("HH.mm.ss")}.{info.AccessNumber}";
                    if (X9Letters.LastRootName != strRootName)
                        break;
                    System.Threading.Thread.Sleep(1100);
                }
                X9Letters.LastRootName = strRootName;
                // Adds the return reference and the ICL extension. The name is saved on the letter
                // record, and PrintLetter relies on it to find the X9 file in
                // ReturnLetterPrepFolder.
                info.PrepFileName = strRootName + "_" + info.ReturnRef.ToString() + "." + X9Settings.ICLExtension;
                update.UpdateLetterInfo.PrepFileName = info.PrepFileName;
                var strOutputIclFileName = Path.Combine(X9Settings.ReturnLetterPrepFolder, info.PrepFileName);
                var strOutputTifFileName = Path.Combine(o.WorkFolder, strRootName + "_" + info.ReturnRef.ToString() + ".tif");

                // The report generators get options whose export destination is the work folder.
                var oFile = new ExportOptions(o);
                oFile.ExportDestinationFolder = oFile.WorkFolder;

                var letterInfo = new ReturnNotificationData()
                {
                    ReferenceNumber = info.AccessNumber,
                    MemberName = info.FullName,
                    MemberAddress = info.MemberAddress,
                    AccountType = info.AccountSubTypeDesc,
                    AccountNumber = info.AccountNum
                };
                // A null item amount becomes 0 and fills the amount, deducted amount and hold
                // amount alike.
                letterInfo.Amount = info.Amount ?? 0M;
                letterInfo.DeductedAmount = info.Amount ?? 0M;
                letterInfo.FeeAmount = info.FeeAmount ?? 0M;
                letterInfo.ItemCategoryName = X9Settings.GetItemCategoryFullName(X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID);
                letterInfo.RRN = info.ReturnRef.ToString();
                letterInfo.CheckNumber = info.CheckNumber;
                letterInfo.ReturnReason = info.ReturnReasonText;
                letterInfo.HoldAmount = info.Amount ?? 0M;
                // Missing hold and deposit dates default to now for the date fields. The deposit
                // date text says "an unknown date" instead of showing that substituted date.
                letterInfo.HoldDate = info.HoldDateTime ?? DateTime.Now;
                letterInfo.DepositDate = info.DepositDate ?? DateTime.Now;
                letterInfo.DepositDateText = info.DepositDate != null 
                    ? info.DepositDate.Value.ToString("MM/dd/yy") 
                    : "an unknown date";
                // For example, a service hold period of 5 gives 6 days in the letter.
                letterInfo.HoldNumberOfDays = svc.HoldPeriod + 1;
                letterInfo.OverdrawnAmount = overdrawnAmount;
                
                var letter = letterInfo;
                logger.ForceTechyInfo = true;
                logger.TechyInfo = $"{letter} ItemAccountID:{info.ItemAccountID} AccountType:{info.AccountType} AccountSubType:{info.AccountSubType}";

                var gramImage = (byte[])null;
                var strImageBench = new Benchmark();
                // Image rendering, X9 file creation and PDF conversion all run under the shared
                // lock.
                lock (X9Letters.letterLock)
                {
                    // Redeposit letters render no image here, because LetterToPdf builds their PDF
                    // straight from the letter data. Wrapped report errors and unsupported types
                    // go to the outer catch.
                    switch (info.LetterType ?? ELetterType.Error)
                    {
                        case ELetterType.RedepositLetter:
                            break;
                        case ELetterType.OverdrawnLetter:
                            try
                            {
                                var rnol = new Reports.ReturnNotificationOverdrawnReport(letter);
                                rnol.GenerateReport(oFile, item.ItemIdentifier, out gramImage);
                            }
                            catch (Exception exc)
                            {
                                throw new Exception("Error generating overdrawn letter", exc);
                            }
                            break;
                        case ELetterType.NonOverdrawnLetter:
                            try
                            {
                                var rno = new Reports.ReturnNotificationNonOverdrawnReport(letter);
                                rno.GenerateReport(oFile, item.ItemIdentifier, out gramImage);
                            }
                            catch (Exception exc)
                            {
                                throw new Exception("Error generating non-overdrawn letter", exc);
                            }
                            break;
                        default:
                            throw new Exception($"Letter type {info.LetterType} not supported");
                    }
                    // Overdrawn and non-overdrawn letters embed the rendered image as an inserted
                    // letter in a single-item X9 file. The file uses EBCDIC and Motorola byte
                    // order, and the file ID is the letter's own or -1.
                    if (info.LetterType != ELetterType.RedepositLetter)
                    {
                        o.SpecificItem = item.ItemIdentifier;
                        o.FileEncodingType = FileEncodingType.EBCDIC;
                        o.ByteOrderType = ByteOrderType.Motorola;
                        o.InsertLetter = true;
                        o.GramImage = gramImage;
                        strImageBench.Stop();
                        logger.TechyInfo = $"Gram image (length={gramImage.Length}). {letter.ToString()}";

                        var strICLBench = new Benchmark();
                        o.FileID = info.FileID ?? -1;
                        var iclFile = GenerateX937FileFromDB(o, strOutputIclFileName);
                        if (iclFile.LastOperationResult != ResultCode.Success)
                        {
                            iclFile.Dispose();
                            throw new Exception("Error generating x9 file for notification letter. " + iclFile.ErrorMessage);
                        }
                        // References to the image are dropped once the X9 file is written and
                        // disposed.
                        o.GramImage = null;
                        gramImage = null;
                        iclFile.Dispose();
                        logger.Benchmark = $"File={strICLBench.Duration} ImageGen={strImageBench.Duration}";
                        logger.LogItemInformationMessage(item.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "Generated x9 file for IRD Print");
                    }
                    // LetterToPdf's result becomes the letter status, and only Prepared makes this
                    // method return true.
                    update.UpdateLetterInfo.LetterStatus = LetterToPdf(info, strOutputIclFileName, o, strRootName, letter);
                }
                success = update.UpdateLetterInfo.LetterStatus == ELetterStatus.Prepared;
            }
            catch (Exception ex)
            {
                success = false;
                var prefix = "Cannot generate notification letters. ";
                // If the accounting service is down, the status goes back to Waiting, which
                // PrepareLetters loads again, and a new exception is thrown.
                if (!X9ServerGlobals.IsAccountingServiceRunning)
                {
                    update.UpdateLetterInfo.LetterStatus = ELetterStatus.Waiting;
                    throw new Exception("Service is down. " + prefix);
                }
                else if (ex.Message.ToLower().Contains("not set") || ex.Message.ToLower().Contains("error occurred") || ex.Message.ToLower().Contains("stop"))
                {
                    update.UpdateLetterInfo.LetterStatus = ELetterStatus.Error;
                    throw;
                }
                else
                {
                    update.UpdateLetterInfo.LetterStatus = ELetterStatus.Error;
                    logger.LogErrorMessage(ex, info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID.Value, "Error generating notification letter");
                }
            }
            finally
            {
                // Runs on success, on false and on rethrow, so the record holds the last status
                // reached.
                item.UpdateAccount(update);
            }
            // Forces a full garbage collection after each letter.
            GC.Collect();
            return success;
        }

        /// <summary>
        /// Looks up the device named "PDF File" the same way as any printer.
        /// </summary>
        private static x9Device GetPDFDevice()
        {
            return Getx9Device("PDF File");
        }

        /// <summary>
        /// Returns the first installed device whose Description equals the name exactly. Otherwise
        /// it falls back to DirectPrinter with the same name, so a null result depends on what
        /// DirectPrinter returns.
        /// </summary>
        private static x9Device Getx9Device(string name)
        {
            var lstDevices = x9Device.Installed;
            x9Device printerDevice = null;
            foreach (var device in lstDevices)
            {
                if (device.Description == name)
                {
                    printerDevice = device;
                    break;
                };
            }
            if (printerDevice == null)
                printerDevice = x9Device.DirectPrinter(name);
            return printerDevice;
        }


        /// <summary>
        /// Creates the letter PDF as rootName.PDF in ReturnLetterDestinationFolder and returns the
        /// resulting status instead of throwing. Overdrawn and non-overdrawn letters are rendered
        /// from the prepared X9 file, and redeposit letters from the letter data.
        /// </summary>
        private ELetterStatus LetterToPdf(NotificationLetterInfo info, string iclName, ExportOptions o, string rootName, Reports.ReturnNotificationData letterData)
        {
            var log = new DBLogger("Letter To PDF");
            log.AuditType = EAuditType.LetterGen;
            var status = ELetterStatus.ErrorPreparing;
            var item = new X9Item(Conn, info.ItemIdentifier);
            var stroutputTifFileName = "";
            var strOutputPdfFileName = string.Empty;
            try
            {
                strOutputPdfFileName = Path.Combine(X9Settings.ReturnLetterDestinationFolder, rootName + ".PDF");
                var b2 = new Benchmark();
                switch (info.LetterType)
                {
                    case ELetterType.NonOverdrawnLetter:
                    case ELetterType.OverdrawnLetter:
                        var pdfDevice = new x9PDF_File();
                        if (pdfDevice == null)
                        {
                            log.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "PDF device not configured");
                            return ELetterStatus.ErrorPreparing;
                        }

                        var formatter = new x9RNL(iclName);

                        formatter.WorkDirectory = o.WorkFolder;
                        formatter.CreatorRoutingNumber = X9Settings.MatchRoutingNum;
                        formatter.OutputToFileDestination = strOutputPdfFileName;
                        // The X9 file is rendered as voided, which the log message reports as a
                        // "voided" PDF.
                        formatter.Void = true;
                        pdfDevice.Print(formatter);
                        break;
                    case ELetterType.RedepositLetter:
                        new Reports.ReturnNotificationRedepositHold(letterData).GenerateReport(o, strOutputPdfFileName);
                        break;
                    // Any other letter type yields ErrorPreparing without creating a file.
                    default:
                        log.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, $"Letter type is invalid. {info.LetterType}");
                        return ELetterStatus.ErrorPreparing;

                }
                log.Benchmark = b2.Duration;
                log.LogItemInformationMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, string.Format("Created {0} PDF. {1}", info.LetterType == ELetterType.RedepositLetter ? "redeposit letter" : "voided", Path.GetFileName(strOutputPdfFileName)));
                status = ELetterStatus.Prepared;
            }
            catch (Exception ex)
            {
                // Any failure while creating the PDF yields ErrorVoidedPDF, which is one of the
                // statuses PrepareLetters loads again.
                status = ELetterStatus.ErrorVoidedPDF;
                log.LogErrorMessage(ex, info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, string.Format("Unable to create {0} PDF. {1}", info.LetterType == ELetterType.RedepositLetter ? "redeposit letter" : "voided", strOutputPdfFileName));
            }

            // A prepared redeposit PDF is also copied to the redeposit folder when that folder
            // differs from the return letter folder. A failed copy gives
            // ErrorVoidedPdfForRedeposit even though the PDF itself exists.
            if (info.LetterType == ELetterType.RedepositLetter && status == ELetterStatus.Prepared)
            {
                try
                {
                    if (X9Settings.RedepositLetterDestinationFolder != X9Settings.ReturnLetterDestinationFolder)
                    {
                        var b3 = new Benchmark();
                        MelsaRia.Tools.axFile.CopyFile(strOutputPdfFileName, X9Settings.RedepositLetterDestinationFolder);
                        log.Benchmark = b3.Duration;
                        log.LogItemInformationMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "Copied PDF for redeposit " + stroutputTifFileName);
                    }
                }
                catch (Exception ex)
                {
                    status = ELetterStatus.ErrorVoidedPdfForRedeposit;
                    log.TechyInfo = ex.Message;
                    log.ForceTechyInfo = true;
                    log.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, $"Unable to copy PDF for redeposit. Copy from {strOutputPdfFileName} to {X9Settings.RedepositLetterDestinationFolder} failed.");
                }
            }
            return status;
        }

        /// <summary>
        /// Prints one prepared letter and returns its final status. The status begins as Printing
        /// and moves to PrintingSkipped, ErrorPreparing, Printed or ErrorPrinting. The finally
        /// block writes the update back to the letter record.
        /// </summary>
        private ELetterStatus PrintLetter(NotificationLetterInfo info, ExportOptions o)
        {
            var log = new DBLogger();
            log.AuditType = EAuditType.LetterGen;
            var item = new X9Item(Conn, info.ItemIdentifier);
            var update = new ItemAccountInfo();
            var printer = "";
            var strOutputIclFileName = "";
            try
            {
                log.TechyInfo = $"{info.LetterType}";
                log.ForceTechyInfo = true;
                update.UpdateLetterInfo.LetterStatus = ELetterStatus.Printing;
                update.ItemAccountID = info.ItemAccountID;
                update.UpdateLetterInfo.AccountLetterID = info.AccountLetterID;
                if (update.UpdateLetterInfo.LetterStatus == ELetterStatus.Printing)
                {
                    // Redeposit letters are skipped without printing when redeposit printing is
                    // turned off.
                    if (info.LetterType == ELetterType.RedepositLetter && !X9Settings.PrintRedepositLetters)
                    {
                        update.UpdateLetterInfo.LetterStatus = ELetterStatus.PrintingSkipped;
                    }
                }
                strOutputIclFileName = "";
                if (update.UpdateLetterInfo.LetterStatus == ELetterStatus.Printing)
                {
                    // Without a prep file name there is no X9 file to print. ErrorPreparing puts
                    // the letter back in the set that PrepareLetters loads.
                    if (string.IsNullOrEmpty(info.PrepFileName))
                    {
                        log.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "Prep filename is not set");
                        update.UpdateLetterInfo.LetterStatus = ELetterStatus.ErrorPreparing;
                    }
                    else
                    {
                        strOutputIclFileName = Path.Combine(X9Settings.ReturnLetterPrepFolder, info.PrepFileName);
                    }
                }
                if (update.UpdateLetterInfo.LetterStatus == ELetterStatus.Printing)
                {
                    var formatter = new x9RNL(strOutputIclFileName);
                    formatter.WorkDirectory = o.WorkFolder;
                    formatter.CreatorRoutingNumber = X9Settings.MatchRoutingNum;
                    // The printer depends on the letter type, and an unrecognized type gives an
                    // empty printer name.
                    printer = info.LetterType == ELetterType.RedepositLetter 
                        ? X9Settings.PrinterRedeposit 
                        : info.LetterType == ELetterType.OverdrawnLetter
                        ? X9Settings.PrinterOverdrawn
                        : info.LetterType == ELetterType.NonOverdrawnLetter 
                        ? X9Settings.PrinterNonOverdrawn 
                        : "";

                    x9Device device;
                    // In print-to-file mode, output goes to the configured file through the PDF
                    // device instead of the letter type's printer.
                    if (X9Settings.IRDPrintToFile)
                    {
                        formatter.OutputToFileDestination = X9Settings.IRDPrintToFileName;
                        device = GetPDFDevice();
                    }
                    else
                    {
                        device = Getx9Device(printer);
                    }
                    if (device == null)
                    {
                        log.LogErrorMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "Printer device not configured for " + printer);
                        return ELetterStatus.ErrorPrinting;
                    }
                    try
                    {
                        var b1 = new Benchmark();
                        device.Print(formatter);
                        log.Benchmark = b1.Duration;
                        log.LogItemInformationMessage(info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "Sent to printer " + printer);
                        update.UpdateLetterInfo.LetterStatus = ELetterStatus.Printed;
                    }
                    catch (Exception ex)
                    {
                        update.UpdateLetterInfo.LetterStatus = ELetterStatus.ErrorPrinting;
                        log.LogErrorMessage(ex, info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, "Unable to print letter. " + printer);
                    }
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, info.ItemIdentifier, EAuditType.LetterGen, info.ItemCategoryID, printer);
                update.UpdateLetterInfo.LetterStatus = ELetterStatus.ErrorPrinting;
            }
            finally
            {
                item.UpdateAccount(update);
            }
            // A null status is reported as Error.
            return update.UpdateLetterInfo.LetterStatus ?? ELetterStatus.Error;
        }

        /// <summary>
        /// Prints an IRD for one item on request. It builds a one-item X9 file named
        /// IrdPrint_{ReturnRef} in the work folder without an inserted letter and formats it as an
        /// IRD. It sends the result to the IRD printer, or to the PDF device in print-to-file mode.
        /// It returns the device's success flag, or false on any error.
        /// </summary>
        public bool PrintIRD(Query.ItemDetail detail, ExportOptions o, int? userID)
        {
            var success = false;
            var oldPrint = true;
            X9Settings.CheckAuthorization();
            var log = new DBLogger();
            log.AuditType = EAuditType.ManualIRD;
            var item = new X9Item(Conn, detail.ItemIdentifier);
            var update = new ItemAccountInfo();
            try
            {
                var b = new Benchmark();
                var strName = string.Format("IrdPrint_{0}", detail.ReturnRef);
                var strOutputIclFileName = Path.Combine(X9Settings.WorkFolder, strName + "." + X9Settings.ICLExtension);

                // These settings are written straight onto the options the caller passed in.
                o.SpecificItem = item.ItemIdentifier;
                o.FileEncodingType = FileEncodingType.EBCDIC;
                o.ByteOrderType = ByteOrderType.Motorola;
                o.InsertLetter = false;
                o.FileID = detail.FileID ?? -1;
                var iclFile = GenerateX937FileFromDB(o, strOutputIclFileName);
                if (iclFile.LastOperationResult != ResultCode.Success)
                {
                    iclFile.Dispose();
                    throw new Exception("Error generating x9 file for ird print. " + iclFile.ErrorMessage);
                }
                iclFile.Dispose();
                b.Stop();

                var strICLBench = new Benchmark();
                var printer = X9Settings.PrinterIRD;
                log.TechyInfo = $"Printer={printer}";
                log.ForceTechyInfo = true;
                var formatter = new x9IRD(strOutputIclFileName);
                formatter.WorkDirectory = o.WorkFolder;
                formatter.CreatorRoutingNumber = X9Settings.MatchRoutingNum;
                formatter.nUp = 1;
                formatter.nUp = 3;
                x9Device device = null;
                if (oldPrint)
                    device = MelsaRia.IRDPrint.OutputDevices.x9Device.DirectPrinter(printer);
                else
                    device = Getx9Device(printer);
                // Print-to-file mode replaces whatever printer device was chosen above.
                if (X9Settings.IRDPrintToFile)
                {
                    formatter.OutputToFileDestination = X9Settings.IRDPrintToFileName;
                    device = GetPDFDevice();
                }
                if (device == null && X9Settings.IRDPrintToFile)
                    device = GetPDFDevice();
                if (device == null)
                {
                    log.LogErrorMessage(detail.ItemIdentifier, EAuditType.LetterGen, detail.ItemCategoryID, "Printer not configured");
                    return false;
                }
                try
                {
                    var pB = new Benchmark();
                    var res = device.Print(formatter);
                    log.Benchmark = strICLBench.Duration;
                    // The item is marked IRD-printed for userID as soon as Print returns, before
                    // res.Success is checked, so a print that reports failure is still recorded.
                    DbItem.UpdateIrdPrinted(DbCommon.GetOptions(X9Settings.ConnectionString), detail.ItemIdentifier, userID);
                    success = res.Success;
                    log.LogItemInformationMessage(detail.ItemIdentifier, EAuditType.ManualIRD, detail.ItemCategoryID, "Sent to IRD printer " + printer);
                    log.Benchmark = $"File={b.Duration} Print={strICLBench.Duration}";
                    if (res.Success)
                    {
                        log.LogItemAudit(detail.ItemIdentifier, EAuditType.ManualIRD, detail.ItemCategoryID, "Successfully printed IRD");
                    }
                    else
                    {
                        log.LogErrorMessage(detail.ItemIdentifier, EAuditType.ManualIRD, detail.ItemCategoryID, res.Message);
                    }
                }
                catch (Exception ex)
                {
                    success = false;
                    update.UpdateLetterInfo.LetterStatus = ELetterStatus.ErrorPrinting;
                    log.LogErrorMessage(ex, detail.ItemIdentifier, EAuditType.LetterGen, detail.ItemCategoryID, "Unable to print IRD. " + printer);
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, detail.ItemIdentifier, EAuditType.LetterGen, detail.ItemCategoryID, $"Error printing IRD");
            }
            return success;
        }
    }
}
