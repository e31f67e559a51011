/*
 * Turns one Item or a list of Items into an in-memory System.Data DataTable with one row per item
 * and a fixed set of typed columns. Either constructor fills the item list, creates the empty
 * named table and then calls CreateDataTableFromList once. That method first defines every column
 * and then walks the list, adding one row per item. Missing optional values are written as
 * DBNull.Value, while a few confidence values are copied as they are. Callers read the finished
 * table through ItemsTable; nothing in the class touches the table after the constructor returns.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class ItemTableType
    {
        /// <summary>
        /// Both constructors use this as the DataTable's TableName, so every table built here
        /// carries this name.
        /// </summary>
        public const string ItemTableTypeName = "ItemTableType";

        /// <summary>
        /// Items to turn into rows, read only by CreateDataTableFromList. With the list constructor
        /// this holds the caller's own list reference, but rows are built during construction, so
        /// later changes to that list do not reach the table.
        /// </summary>
        readonly List<Item> _items;
        /// <summary>
        /// Built once during construction. Being readonly, it always refers to the same DataTable,
        /// though the rows inside it can still be changed by whoever gets it through ItemsTable.
        /// </summary>
        readonly DataTable _itemTable;

        /// <summary>
        /// Pass back the created table.
        /// </summary>
        public DataTable ItemsTable => _itemTable;

        /// <summary>
        /// Constructor when given a list of items on which to create.
        /// </summary>
        public ItemTableType(List<Item> items)
        {
            _items = new List<Item>();
            // Keeps the caller's list by reference. An empty list gives a table with all its
            // columns and no rows. A null list passes this point and the columns are still added,
            // but the row loop then throws NullReferenceException.
            _items = items;
            // The table must exist before CreateDataTableFromList runs, since that method adds its
            // columns to this object.
            _itemTable = new DataTable(ItemTableTypeName);
            // Runs once per instance. A second run would add column names that are already
            // present, which DataColumnCollection rejects with DuplicateNameException.
            CreateDataTableFromList();
        }
        /// <summary>
        /// Constructor when given one item on which to create.
        /// </summary>
        public ItemTableType(Item item)
        {
            _items = new List<Item>();
            // Wraps the single item in a one-element list so that both constructors share the same
            // builder. A null item is stored as it is and makes the builder throw when IsValid is
            // called on it.
            _items.Add(item);
            _itemTable = new DataTable(ItemTableTypeName);
            CreateDataTableFromList();
        }
        /// <summary>
        /// Creates a table with all the columns and data structures for the given _items list.
        /// </summary>
        void CreateDataTableFromList()
        {
            // create the structure of the table: column names and types.
            _itemTable.Columns.Add("Id", typeof(long));
            // The column names here must match the keys used when filling rows below, since the
            // DataRow indexer throws ArgumentException for a name the table does not have. The
            // type given to each column decides what values a row will accept.
            _itemTable.Columns.Add("BatchId", typeof(long));
            _itemTable.Columns.Add("SectionId", typeof(long));
            _itemTable.Columns.Add("ItemDate", typeof(DateTime));
            _itemTable.Columns.Add("ItemDateConf", typeof(int));
            _itemTable.Columns.Add("DateAdded", typeof(DateTime));
            _itemTable.Columns.Add("Sequence", typeof(long));
            _itemTable.Columns.Add("FrontImagePath", typeof(string));
            _itemTable.Columns.Add("FrontImageIndex", typeof(int));
            _itemTable.Columns.Add("RearImagePath", typeof(string));
            _itemTable.Columns.Add("RearImageIndex", typeof(int));
            _itemTable.Columns.Add("MicrLine", typeof(string));
            _itemTable.Columns.Add("ScannerMicrLine", typeof(string));
            _itemTable.Columns.Add("AmpLibMicrLineConf", typeof(int));
            _itemTable.Columns.Add("AmpLibMicrOk", typeof(bool));
            _itemTable.Columns.Add("AmpLibImagesOk", typeof(bool));
            _itemTable.Columns.Add("AmpLibImagesTooDark", typeof(bool));
            _itemTable.Columns.Add("AmpLibImagesTooLight", typeof(bool));
            _itemTable.Columns.Add("AmpLibImagesNotSize", typeof(bool));
            _itemTable.Columns.Add("AmpLibImageRearMissing", typeof(bool));
            _itemTable.Columns.Add("AmpLibImageFrontMissing", typeof(bool));
            // Amount, CAR, LAR and the two custom amounts are decimal columns, so money values are
            // kept without binary floating-point rounding.
            _itemTable.Columns.Add("Amount", typeof(decimal));
            _itemTable.Columns.Add("RoutingNumber", typeof(string));
            _itemTable.Columns.Add("Account", typeof(string));
            _itemTable.Columns.Add("CheckNumber", typeof(string));
            _itemTable.Columns.Add("AuxOnUs", typeof(string));
            _itemTable.Columns.Add("OnUs", typeof(string));
            _itemTable.Columns.Add("Epc", typeof(string));
            _itemTable.Columns.Add("ItemType", typeof(int));
            _itemTable.Columns.Add("ItemStatus", typeof(int));
            _itemTable.Columns.Add("ItemStatusReason", typeof(int));
            _itemTable.Columns.Add("ReviewDateTime", typeof(DateTime));
            _itemTable.Columns.Add("Branch", typeof(string));
            _itemTable.Columns.Add("VerifyMicrLine", typeof(string));
            _itemTable.Columns.Add("VerifyMicrLineConf", typeof(int));
            _itemTable.Columns.Add("CAR", typeof(decimal));
            _itemTable.Columns.Add("CARConf", typeof(int));
            _itemTable.Columns.Add("LAR", typeof(decimal));
            _itemTable.Columns.Add("LARConf", typeof(int));
            _itemTable.Columns.Add("Serial", typeof(string));
            _itemTable.Columns.Add("SerialConf", typeof(int));
            _itemTable.Columns.Add("SignatureExists", typeof(bool));
            _itemTable.Columns.Add("SignatureExistsConf", typeof(int));
            _itemTable.Columns.Add("PayeeName", typeof(string));
            _itemTable.Columns.Add("PayeeNameConf", typeof(int));
            _itemTable.Columns.Add("PayorName", typeof(string));
            _itemTable.Columns.Add("PayorNameConf", typeof(int));
            _itemTable.Columns.Add("ReviewUserId", typeof(int));
            _itemTable.Columns.Add("LastAccessUserId", typeof(int));
            _itemTable.Columns.Add("ImageFocus", typeof(int));
            _itemTable.Columns.Add("MicrFocus", typeof(int));
            _itemTable.Columns.Add("AmountFocus", typeof(int));
            _itemTable.Columns.Add("ErrorFocus", typeof(int));
            _itemTable.Columns.Add("DuplicateId", typeof(long));
            _itemTable.Columns.Add("PayeeAccount", typeof(string));
            _itemTable.Columns.Add("CouponItemId", typeof(long));
            _itemTable.Columns.Add("InputFrontImagePath", typeof(string));
            _itemTable.Columns.Add("InputRearImagePath", typeof(string));
            _itemTable.Columns.Add("DepositAccountId", typeof(long));
            _itemTable.Columns.Add("CustomReference", typeof(string));
            _itemTable.Columns.Add("ItemIdentifier", typeof(string));
            _itemTable.Columns.Add("TransactionId", typeof(long));
            _itemTable.Columns.Add("CashEquivalentType", typeof(int));
            _itemTable.Columns.Add("IsForeign", typeof(bool));
            _itemTable.Columns.Add("IsSendBack", typeof(bool));
            _itemTable.Columns.Add("FrontImageExtractPath", typeof(string));
            _itemTable.Columns.Add("RearImageExtractPath", typeof(string));
            _itemTable.Columns.Add("FileId", typeof(long));
            _itemTable.Columns.Add("Currency", typeof(int));
            _itemTable.Columns.Add("Transcode", typeof(string));
            _itemTable.Columns.Add("CustomString1", typeof(string));
            _itemTable.Columns.Add("CustomString2", typeof(string));
            _itemTable.Columns.Add("CustomString3", typeof(string));
            _itemTable.Columns.Add("CustomString4", typeof(string));
            _itemTable.Columns.Add("CustomAmount1", typeof(decimal));
            _itemTable.Columns.Add("CustomAmount2", typeof(decimal));
            _itemTable.Columns.Add("CustomBool1", typeof(bool));
            _itemTable.Columns.Add("CustomBool2", typeof(bool));
            _itemTable.Columns.Add("CustomInteger1", typeof(long));
            _itemTable.Columns.Add("CustomInteger2", typeof(long));
            _itemTable.Columns.Add("CustomDateTime1", typeof(DateTime));
            // No primary key or constraint is defined on the table, so Rows.Add below accepts
            // items with duplicate Id values.
            _itemTable.Columns.Add("CustomDateTime2", typeof(DateTime));

            // loop back through the given list of items and insert into our table.
            foreach( var item in _items )
            {
                // NewRow creates a row with this table's columns, each starting at its default of
                // DBNull.Value. The row is not part of the table until Rows.Add at the end of the
                // loop.
                var newRow = _itemTable.NewRow();
                // Called on each item before any of its values are read, so the row reflects the
                // item as it stands after this call.
                item.IsValid(true);  // cross our fingers
                newRow["Id"] = item.Id;
                // A DataRow column is emptied with DBNull.Value rather than a plain null, hence
                // the null test. The (object) cast gives both branches the common type object.
                // Example: a null BatchId stores DBNull.Value, while a BatchId of 42 stores the
                // boxed long 42.
                newRow["BatchId"] = item.BatchId == null ? (object)DBNull.Value : item.BatchId;
                newRow["SectionId"] = item.SectionId == null ? (object)DBNull.Value : item.SectionId;
                newRow["ItemDate"] = item.ItemDate == null ? (object)DBNull.Value : item.ItemDate;
                newRow["ItemDateConf"] = item.ItemDateConf == null ? (object)DBNull.Value : item.ItemDateConf;
                newRow["DateAdded"] = item.DateAdded == null ? (object)DBNull.Value : item.DateAdded;
                newRow["Sequence"] = item.Sequence == null ? (object)DBNull.Value : item.Sequence;
                // String properties use ?? instead, so only null becomes DBNull.Value and an empty
                // string stays an empty string. Example: a null FrontImagePath gives DBNull.Value,
                // and "" gives "".
                newRow["FrontImagePath"] = item.FrontImagePath ?? (object)DBNull.Value;
                newRow["FrontImageIndex"] = item.FrontImageIndex == null ? (object)DBNull.Value : item.FrontImageIndex;
                newRow["RearImagePath"] = item.RearImagePath ?? (object)DBNull.Value;
                newRow["RearImageIndex"] = item.RearImageIndex == null ? (object)DBNull.Value : item.RearImageIndex;
                newRow["MicrLine"] = item.MicrLine ?? (object)DBNull.Value;
                newRow["ScannerMicrLine"] = item.ScannerMicrLine ?? (object)DBNull.Value;
                // just leave this value as it is
                newRow["AmpLibMicrLineConf"] = item.AmpLibMicrLineConf;
                // The nullable flags follow the same rule, so each of these bool columns can hold
                // true, false or DBNull.Value.
                newRow["AmpLibMicrOk"] = item.AmpLibMicrOk == null ? (object)DBNull.Value : item.AmpLibMicrOk;
                newRow["AmpLibImagesOk"] = item.AmpLibImagesOk == null ? (object)DBNull.Value : item.AmpLibImagesOk;
                newRow["AmpLibImagesTooDark"] = item.AmpLibImagesTooDark == null ? (object)DBNull.Value : item.AmpLibImagesTooDark;
                newRow["AmpLibImagesTooLight"] = item.AmpLibImagesTooLight == null ? (object)DBNull.Value : item.AmpLibImagesTooLight;
                newRow["AmpLibImagesNotSize"] = item.AmpLibImagesNotSize == null ? (object)DBNull.Value : item.AmpLibImagesNotSize;
                newRow["AmpLibImageRearMissing"] = item.AmpLibImageRearMissing == null ? (object)DBNull.Value : item.AmpLibImageRearMissing;
                newRow["AmpLibImageFrontMissing"] = item.AmpLibImageFrontMissing == null ? (object)DBNull.Value : item.AmpLibImageFrontMissing;
                newRow["Amount"] = item.Amount == null ? (object)DBNull.Value : item.Amount;
                newRow["RoutingNumber"] = item.RoutingNumber ?? (object)DBNull.Value;
                newRow["Account"] = item.Account ?? (object)DBNull.Value;
                newRow["CheckNumber"] = item.CheckNumber ?? (object)DBNull.Value;
                newRow["AuxOnUs"] = item.AuxOnUs ?? (object)DBNull.Value;
                newRow["OnUs"] = item.OnUs ?? (object)DBNull.Value;
                newRow["Epc"] = item.Epc ?? (object)DBNull.Value;
                newRow["ItemType"] = item.ItemType == null ? (object)DBNull.Value : item.ItemType;
                newRow["ItemStatus"] = item.ItemStatus == null ? (object)DBNull.Value : item.ItemStatus;
                newRow["ItemStatusReason"] = item.ItemStatusReason == null ? (object)DBNull.Value : item.ItemStatusReason;
                newRow["ReviewDateTime"] = item.ReviewDateTime == null ? (object)DBNull.Value : item.ReviewDateTime;
                newRow["Branch"] = item.Branch ?? (object)DBNull.Value;
                newRow["VerifyMicrLine"] = item.VerifyMicrLine ?? (object)DBNull.Value;
                // just leave this value as it is
                newRow["VerifyMicrLineConf"] = item.VerifyMicrLineConf;
                // CAR and LAR are null-tested here, while their confidence columns on the lines
                // that follow are copied without a test.
                newRow["CAR"] = item.CAR == null ? (object)DBNull.Value : item.CAR;
                newRow["CARConf"] = item.CARConf;  // just leave this value as it is (do not check for null)
                newRow["LAR"] = item.LAR == null ? (object)DBNull.Value : item.LAR;
                newRow["LARConf"] = item.LARConf;  // just leave this value as it is (do not check for null)
                newRow["Serial"] = item.Serial ?? (object)DBNull.Value;
                newRow["SerialConf"] = item.SerialConf;  // just leave this value as it is
                newRow["SignatureExists"] = item.SignatureExists == null ? (object)DBNull.Value : item.SignatureExists;
                // SignatureExistsConf, PayeeNameConf and PayorNameConf are written with no
                // null-to-DBNull step, like CARConf, LARConf and SerialConf, so the row gets
                // whatever value the property returns.
                newRow["SignatureExistsConf"] = item.SignatureExistsConf;
                newRow["PayeeName"] = item.PayeeName ?? (object)DBNull.Value;
                newRow["PayeeNameConf"] = item.PayeeNameConf;
                newRow["PayorName"] = item.PayorName ?? (object)DBNull.Value;
                newRow["PayorNameConf"] = item.PayorNameConf;
                newRow["ReviewUserId"] = item.ReviewUserId == null ? (object)DBNull.Value : item.ReviewUserId;
                newRow["LastAccessUserId"] = item.LastAccessUserId == null ? (object)DBNull.Value : item.LastAccessUserId;
                newRow["ImageFocus"] = item.ImageFocus == null ? (object)DBNull.Value : item.ImageFocus;
                newRow["MicrFocus"] = item.MicrFocus == null ? (object)DBNull.Value : item.MicrFocus;
                newRow["AmountFocus"] = item.AmountFocus == null ? (object)DBNull.Value : item.AmountFocus;
                newRow["ErrorFocus"] = item.ErrorFocus == null ? (object)DBNull.Value : item.ErrorFocus;
                newRow["DuplicateId"] = item.DuplicateId == null ? (object)DBNull.Value : item.DuplicateId;
                newRow["PayeeAccount"] = item.PayeeAccount ?? (object)DBNull.Value;
                newRow["CouponItemId"] = item.CouponItemId == null ? (object)DBNull.Value : item.CouponItemId;
                newRow["InputFrontImagePath"] = item.InputFrontImagePath ?? (object)DBNull.Value;
                newRow["InputRearImagePath"] = item.InputRearImagePath ?? (object)DBNull.Value;
                newRow["DepositAccountId"] = item.DepositAccountId == null ? (object)DBNull.Value : item.DepositAccountId;
                newRow["CustomReference"] = item.CustomReference ?? (object)DBNull.Value;
                newRow["ItemIdentifier"] = item.ItemIdentifier ?? (object)DBNull.Value;
                newRow["TransactionId"] = item.TransactionId == null ? (object)DBNull.Value : item.TransactionId;
                // The column name and the property name differ here: the CashEquivalentType column
                // takes its value from item.CashEquivalent.
                newRow["CashEquivalentType"] = item.CashEquivalent == null ? (object)DBNull.Value : item.CashEquivalent;
                newRow["IsForeign"] = item.IsForeign == null ? (object)DBNull.Value : item.IsForeign;
                newRow["IsSendBack"] = item.IsSendBack == null ? (object)DBNull.Value : item.IsSendBack;
                newRow["FrontImageExtractPath"] = item.FrontImageExtractPath ?? (object)DBNull.Value;
                newRow["RearImageExtractPath"] = item.RearImageExtractPath ?? (object)DBNull.Value;
                newRow["FileId"] = item.FileId == null ? (object)DBNull.Value : item.FileId;
                newRow["Currency"] = item.Currency == null ? (object)DBNull.Value : item.Currency;
                newRow["Transcode"] = item.Transcode ?? (object)DBNull.Value;
                newRow["CustomString1"] = item.CustomString1 ?? (object)DBNull.Value;
                newRow["CustomString2"] = item.CustomString2 ?? (object)DBNull.Value;
                newRow["CustomString3"] = item.CustomString3 ?? (object)DBNull.Value;
                newRow["CustomString4"] = item.CustomString4 ?? (object)DBNull.Value;
                newRow["CustomAmount1"] = item.CustomAmount1 == null ? (object)DBNull.Value : item.CustomAmount1;
                newRow["CustomAmount2"] = item.CustomAmount2 == null ? (object)DBNull.Value : item.CustomAmount2;
                newRow["CustomBool1"] = item.CustomBool1 == null ? (object)DBNull.Value : item.CustomBool1;
                newRow["CustomBool2"] = item.CustomBool2 == null ? (object)DBNull.Value : item.CustomBool2;
                newRow["CustomInteger1"] = item.CustomInteger1 == null ? (object)DBNull.Value : item.CustomInteger1;
                newRow["CustomInteger2"] = item.CustomInteger2 == null ? (object)DBNull.Value : item.CustomInteger2;
                newRow["CustomDateTime1"] = item.CustomDateTime1 == null ? (object)DBNull.Value : item.CustomDateTime1;
                // Columns are assigned in the order they were added above. A column added above
                // but never set in this loop would keep DBNull.Value in every row.
                newRow["CustomDateTime2"] = item.CustomDateTime2 == null ? (object)DBNull.Value : item.CustomDateTime2;
                // Rows.Add attaches the filled row; without it the table would have columns but no
                // rows. Rows appear in the same order as the items in the list.
                _itemTable.Rows.Add(newRow);
            }
        }
    }
}
