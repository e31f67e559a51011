using MelsaRia.Tools;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using System;
using System.Collections.Generic;
using System.Linq;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// encapsulate code required to generate a deposit file intended to send to RDM (RDC manager) or Checkpoint to deposit
    /// incoming items through an outsource deposit service.
    /// </summary>
    public class X9Deposits
    {
        /// <summary>
        /// Selects at most MaxRedepositsPerFile incoming forward items whose status is
        /// ValidationComplete, in ascending ItemID order, so repeated runs take the oldest items
        /// first.
        /// </summary>
        internal static List<ItemDetail> GetDepositItems(ConnectionInfo conn, ExportOptions o)
        {
            List<ItemDetailCriteria> criList = new List<ItemDetailCriteria>();
            ItemDetailCriteria idcc = new ItemDetailCriteria();
            idcc.SortFieldOnly = true;              //query will be sorted by this field but it will not be used as a filter
            idcc.FieldTag = EItemDetailField.ItemID;
            idcc.FieldOrder = EFieldOrder.Ascending;

            ItemDetailCriteria idcv = new ItemDetailCriteria(EItemDetailField.ItemStatus, ((int)EItemStatus.ValidationComplete).ToString(), EFieldOrder.NoOrder);
            criList.Add(idcc);
            criList.Add(idcv);

            ItemDetailCriteria idci = new ItemDetailCriteria(EItemDetailField.IsIncoming, "1", EFieldOrder.NoOrder);
            criList.Add(idci);                  //just incoming items

            QueryOptions qo = new QueryOptions();
            qo.QueryRows = EQueryRows.ByTop;
            qo.Top = o.MaxRedepositsPerFile;

            // Only ItemID, FileID and ItemAmount are filled on the returned items; other fields
            // must not be relied on.
            EItemDetailField[] requestFields = { // validation might not be complete on all fields so SELECT just specific fields we need
                    EItemDetailField.ItemID, EItemDetailField.FileID, EItemDetailField.ItemAmount
                };

            ItemDetailQuery ridq = new ItemDetailQuery
            {
                Conn = conn,
                QueryOptions = qo,
                Fields = new List<EItemDetailField>(requestFields)
            };

            return ridq.GetItemDetail(conn, qo, criList, EItemType.ForwardItem, false);
        }

        /// <summary>
        /// Build a deposit file from the incoming items whose validation is complete and store it in the database.
        /// Returns the new file ID, or -1 when there is nothing to deposit.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="exportOptions"></param>
        internal static long GenerateDepositICLFileInDB(ConnectionInfo conn, ExportOptions exportOptions,
                                                                        DBLogger log, out int countItems, out decimal itemAmount)
        {
            long fileId = -1;
            X9File oFile = new X9File(conn);
            countItems = 0;
            itemAmount = 0.00M;
            // Source file IDs flagged during the run; the finally block clears the same flag on
            // each, even on failure.
            List<long> fileIdList = new List<long>();   //list of files being uploaded that must be marked when done
            // Status updates run on this separate connection so they commit or roll back as their
            // own transaction.
            ConnectionInfo conn2 = new ConnectionInfo(conn.ConnectionString);    //new connection for writing
            try
            {
                exportOptions.CollectionTypeIndicator = "01";        //'01' = not immediate credit”, and “02” = immediate credit”
                List<ItemDetail> iddList = GetDepositItems(conn, exportOptions);     // get items with validation complete and incoming
                if (iddList.Count == 0)
                {
                    return -1;
                }

                // If more items come back than this cap, only the first 9,999 in ItemID order are
                // used. For example, 12,000 items give one file of 9,999, and the remaining 2,001
                // wait for another run.
                const int MAX_ITEMS = 9999;             //max number of 25 records per ICL file.  This limit applies to all the ICL file building functions.
                if (iddList.Count > MAX_ITEMS)
                {
                    log.LogWarningMessage(string.Format("Only {0} items can be deposited at one time for {1}.  Please generate deposit file again to deposit the remaining items.", MAX_ITEMS, exportOptions.VendorIdentifier));   //queue message so it appears later.
                    iddList.RemoveRange(MAX_ITEMS, iddList.Count - MAX_ITEMS);
                }
                countItems = iddList.Count;

                // list of file IDs must be copied off before update harshing the validation data
                foreach (ItemDetail id in iddList)
                {
                    // Items with no amount count as zero in the total, so the total can be lower
                    // than the sum the file would carry.
                    itemAmount += id.ItemAmount.HasValue ? id.ItemAmount.Value : 0.00M;
                    // A missing FileID becomes 0 and is flagged like any other ID.
                    if (!fileIdList.Contains(id.FileID.GetValueOrDefault()))
                    {
                        fileIdList.Add(id.FileID.GetValueOrDefault());
                    }
                }

                // flag files now so they cannot be imported or exported by other processes (and they don't show up
                // in future generate deposit file jobs if the file is not complete)
                foreach (long id in fileIdList)
                {
                    // The flag keeps other processes from importing or exporting these files and
                    // hides them from later deposit runs until it is cleared in finally.
                    X9Update.UpdateFile(conn, id, null, null, null, null, true);
                }

                // get list of 25 records for items
                List<BaseRecord> _25RecordList = null;
                _25RecordList = ExportRecords.CopyForwardRecords(iddList, conn, exportOptions, false);
                if (_25RecordList.Count == 0)
                {
                    throw new Exception("There are no forward records for deposits");
                }

                // Each item should yield exactly one 25 record; a mismatch stops the run before
                // anything is saved.
                int count25 = X9File.CountRecords(_25RecordList, X937RecordType.X937Record25);
                if (count25 != iddList.Count)
                {
                    throw new Exception($"The number of items does not match the number of items in the database. Items:{iddList.Count} Database Items:{count25}");
                }

                //Mark as deposited.  Do it to the records because 25 records written from DB might not have current information because
                // they are dependent digest records that were previously deleted.  The constructor initializes these fields from
                // the database rows.       
                foreach (BaseRecord br in _25RecordList)
                {
                    // Status is set on the record objects because records built from the database
                    // may not reflect current status.
                    if (br.Type == X937RecordType.X937Record25)
                    {
                        X937Record25 x25 = (X937Record25)br;
                        x25.ItemStatus = EItemStatus.Deposited;
                    }
                }

                // create a file containing the 25 records and store it in the database
                string tag = string.Format("Retrieved {0} items to deposit. Adding forward records to the database...", iddList.Count);
                log.LogInformationMessage(tag);
                // If the save fails, fileId is still -1, so the catch block deletes nothing.
                oFile = ExportRecords.SaveForwardRecordsToDB(conn, _25RecordList, exportOptions.CompletedFolder,
                                                                    exportOptions.FileNameRoot);
                if (oFile.LastOperationResult != ResultCode.Success)
                {
                    throw new Exception($"{oFile.LastOperationResult} {oFile.ErrorMessage}");
                }
                // From here on a failure makes the catch block delete this stored file.
                fileId = oFile.FileID;

                // Compares the count reported by the saved file with the 25 records built.
                if (oFile.ItemCount != count25)
                {
                    throw new Exception($"The number of items do not match the number of forward items in the database. Items:{iddList.Count} Stored Items:{count25}");
                }

                //mark as done in a second connection
                conn2.BeginTransaction();            // no longer undoable
                oFile.Conn = conn;

                foreach (ItemDetail id in iddList)
                {
                    // A missing ItemID is passed as 0.
                    UpdateItemStatus(conn2, id.ItemID.GetValueOrDefault(0), EItemStatus.Deposited);
                }

                // Once committed, the status changes are not rolled back.
                conn2.EndTransaction(true);     // no longer undoable
            }
            catch (Exception)
            {
                // Rolls back item status changes still pending, so items keep ValidationComplete
                // and are picked up again.
                if (conn2 != null && conn2.InTransaction)
                {
                    conn2.EndTransaction(false);    //rollback
                }

                if (fileId != -1)
                {
                    X9Maintain.DeleteFile(conn, fileId, false);   //delete file that was created, but not saved, in output table
                }
                throw;
            }
            finally
            {
                foreach (long id in fileIdList)
                {
                    X9Update.UpdateFile(conn, id, null, null, null, null, false);
                }
            }
            return fileId;
        }

        /// <summary>
        /// set the status of a forward item
        /// </summary>
        internal static void UpdateItemStatus(ConnectionInfo conn, long itemId, EItemStatus status)
        {
            // Updates without a reservation requirement, so the caller does not need to hold a
            // reservation on the item.
            ItemIdentifier ii = new ItemIdentifier(EItemType.ForwardItem, itemId);
            X9Item oItem = new X9Item(conn, ii);
            ItemUpdateInfo iui = new ItemUpdateInfo();
            iui.Reservation = EReservation.NoRequirement;
            iui.ItemStatus = status;
            oItem.Update(iui);
        }

        /// <summary>
        /// extract IDs from X9Record25's 
        /// </summary>
        internal static List<long> ExtractRecord25ItemIds(List<BaseRecord> recordList)
        {
            List<long> idList = new List<long>();
            foreach (BaseRecord br in recordList)
            {
                if (br.Type == X937RecordType.X937Record25)
                {
                    // IDs of zero or below are skipped, so records with no stored ID produce no
                    // entry.
                    long id = Convert.ToInt64(((X937Record25)br).ID);
                    if (id > 0)
                    {
                        idList.Add(id);
                    }
                }
            }
            return idList;
        }


    }
}
