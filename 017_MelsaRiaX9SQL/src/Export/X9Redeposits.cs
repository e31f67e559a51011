/*
 * Redeposit export: the Redeposits queue is queried, the return items are turned into forward
 * records, and those records are saved as a new file. When markItems is set, the items are then
 * moved to Deposited in a separate transaction. A failure at any step rolls back the marking and
 * deletes a file that was already stored, so the file and the item statuses change together or not
 * at all.
 */
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using System;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// Builds a redeposit file: the return items waiting in the Redeposits queue, converted back to
    /// forward items, stored in the database as a new forward file.
    /// </summary>
    public class X9Redeposits
    {
        /// <summary>
        /// Return items in the Redeposits status whose cash letter business date lies in the export
        /// window, oldest first, at most MaxRedepositsPerFile.
        /// </summary>
        internal static List<ItemDetail> GetRedepositItems(ConnectionInfo conn, ExportOptions o)
        {
            List<ItemDetailCriteria> criList = new List<ItemDetailCriteria>();
            ItemDetailCriteria idcc = new ItemDetailCriteria();
            // This criterion only sorts the rows by ReturnItemID ascending and does not filter.
            idcc.SortFieldOnly = true;
            idcc.FieldTag = EItemDetailField.ReturnItemID;
            idcc.FieldOrder = EFieldOrder.Ascending;
            criList.Add(idcc);
            criList.Add(new ItemDetailCriteria(EItemDetailField.ItemStatus, ((int)EItemStatus.Redeposits).ToString(), EFieldOrder.NoOrder));
            criList.Add(new ItemDetailCriteria(EItemDetailField.CashLetterBusinessDate, o.BusinessDaysAgoStartDateWithPartial.ToShortDateString(),
                o.DaysAgoEndDate.ToShortDateString(), EFieldOrder.NoOrder));

            QueryOptions qo = new QueryOptions();
            qo.QueryRows = EQueryRows.ByTop;
            // Top caps the rows returned, so a longer queue is drained over several files.
            qo.Top = o.MaxRedepositsPerFile;

            EItemDetailField[] requestFields = {
                    EItemDetailField.ReturnItemID, EItemDetailField.FileID, EItemDetailField.ItemAmount, EItemDetailField.OnUs,
                    EItemDetailField.AuxOnUs, EItemDetailField.PayorBusinessDate, EItemDetailField.PayorSequenceNum
                };

            ItemDetailQuery ridq = new ItemDetailQuery
            {
                Conn = conn,
                QueryOptions = qo,
                Fields = new List<EItemDetailField>(requestFields)
            };
            return ridq.GetItemDetail(conn, qo, criList, EItemType.ReturnItem, false);
        }

        /// <summary>
        /// Returns the new file ID, or -1 when no item waits for redeposit. With markItems the
        /// items are moved to Deposited once the file is stored.
        /// </summary>
        internal static long GenerateRedepositICLFileInDB(ConnectionInfo conn, ExportOptions o, DBLogger log, bool markItems,
                                                         out int countItems, out decimal itemAmount)
        {
            long fileId = -1;
            countItems = 0;
            itemAmount = 0.00M;
            // A second connection keeps the status transaction apart from conn, which is used for
            // the query, the save and any cleanup delete.
            ConnectionInfo conn2 = new ConnectionInfo(conn.ConnectionString);
            try
            {
                List<ItemDetail> items = GetRedepositItems(conn, o);
                if (items.Count == 0)
                    return -1;

                countItems = items.Count;
                foreach (ItemDetail id in items)
                    itemAmount += id.ItemAmount.GetValueOrDefault();

                List<BaseRecord> records = ExportRecords.ConvertReturnToForwardRecords(items, conn, o);
                // Each item must become exactly one type 25 record. For example, 40 items
                // producing 39 records stop the export before anything is saved.
                int count25 = X9File.CountRecords(records, X937RecordType.X937Record25);
                if (count25 != items.Count)
                    throw new Exception($"The number of items does not match the number of forward records. Items:{items.Count} Records:{count25}");

                log.LogInformationMessage(string.Format("Retrieved {0} items to redeposit. Adding forward records to the database...", items.Count));
                X9File oFile = ExportRecords.SaveForwardRecordsToDB(conn, records, o.CompletedFolder, o.FileNameRoot);
                if (oFile.LastOperationResult != ResultCode.Success)
                    throw new Exception($"{oFile.LastOperationResult} {oFile.ErrorMessage}");
                // fileId is set only after a successful save, so the catch deletes a file only
                // when one was stored.
                fileId = oFile.FileID;

                if (markItems)
                {
                    conn2.BeginTransaction();
                    foreach (ItemDetail id in items)
                    {
                        X9Item oItem = new X9Item(conn2, new ItemIdentifier(EItemType.ReturnItem, id.ReturnItemID));
                        oItem.Update(new ItemUpdateInfo { Reservation = EReservation.NoRequirement, ItemStatus = EItemStatus.Deposited });
                    }
                    conn2.EndTransaction(true);
                }
            }
            catch (Exception)
            {
                // An update failure rolls back every status change made so far before the file is
                // deleted.
                if (conn2.InTransaction)
                    conn2.EndTransaction(false);
                if (fileId != -1)
                    X9Maintain.DeleteFile(conn, fileId, false);
                throw;
            }
            return fileId;
        }
    }
}
