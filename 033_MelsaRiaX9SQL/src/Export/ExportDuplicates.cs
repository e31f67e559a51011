/*
 * Builds an XML report of the duplicate items recorded for one file and writes it to the given
 * path. Export loads up to 100 duplicate detail rows through X9Query, and GetItems turns them into
 * a "Duplicates" root element using GetItem and GetAttribute for each row. The rows must arrive
 * grouped: each flagged duplicate row is followed by the rows it duplicates. No file is written
 * when the query returns nothing, and any exception is logged through DBLogger rather than
 * rethrown.
 */
using MelsaRia.Tools;
using MelsaRia.X9SQL.Query;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;


namespace MelsaRia.X9SQL.Export
{
    class ExportDuplicates
    {
        public string DBConnection { get; set; }

        /// <summary>
        /// A missing value becomes an empty string; otherwise the result is 24-hour text, so
        /// 2:05:09 PM renders its time part as "14:05:09".
        /// </summary>
        private string FormatDateTime(DateTime? dt)
        {
            if (!dt.HasValue)
            {
                return "";
            }
            return dt.Value.ToString("yyyy-MM-dd HH:mm:ss");
        }

        private string FormatDateOnly(DateTime? dt)
        {
            if (!dt.HasValue)
            {
                return "";
            }
            return dt.Value.ToString("yyyy-MM-dd");
        }

        /// <summary>
        /// A null value is written as an empty attribute because XAttribute does not accept a null
        /// value. Any other failure is rethrown with the attribute name in the message.
        /// </summary>
        private XAttribute GetAttribute(string strName, object oValue)
        {
            XAttribute xa = null;
            try
            {
                if (oValue == null)
                {
                    xa = new XAttribute(strName, "");
                }
                else
                {
                    xa = new XAttribute(strName, oValue);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Attibute {0}. {1}", strName, ex.Message));
            }
            return xa;
        }

        /// <summary>
        /// A row flagged as the duplicate becomes an "Item" with a DuplicateType attribute, and any
        /// other row becomes an "OriginalItem". Both carry the same eleven attributes, with dates
        /// pre-formatted as strings.
        /// </summary>
        private XElement GetItem(ItemDetail item)
        {
            string strElementName = (item.IsTheDuplicate == true) ? "Item" : "OriginalItem";
            var e = new XElement(strElementName);
            if (item.IsTheDuplicate == true)
            {
                e.Add(new XAttribute("DuplicateType", item.DuplicateType.ToString()));
            }
            
            e.Add(this.GetAttribute("RoutingNum", item.RoutingNum));
            e.Add(this.GetAttribute("OnUs", item.OnUs));
            e.Add(this.GetAttribute("AuxOnUs", item.AuxOnUs));
            e.Add(this.GetAttribute("SequenceNum", item.SequenceNum));
            e.Add(this.GetAttribute("PayorRoutingNum", item.PayorRoutingNum));
            e.Add(this.GetAttribute("Amount", item.ItemAmount));
            e.Add(this.GetAttribute("ReceivedDate", this.FormatDateTime(item.RecordedDateTime)));
            e.Add(this.GetAttribute("FileName", item.FileName));
            e.Add(this.GetAttribute("CashLetterID", item.X9CashLetterID));
            e.Add(this.GetAttribute("BundleID", item.X9BundleID));
            e.Add(this.GetAttribute("BusinessDate", this.FormatDateOnly(item.BusinessDate)));
            return e;
        }
        /// <summary>
        /// Relies on row order: each flagged row opens an Item, and the unflagged rows after it, up
        /// to the next flagged row, are nested inside it. For example, [D, O, O, D, O] yields two
        /// Items, with two and one OriginalItem children. Unflagged rows before the first flagged
        /// row are not written.
        /// </summary>
        private XElement GetItems(List<ItemDetail> items)
        {
            var root = new XElement("Duplicates");
            root.Add(new XAttribute("Type", "Item"));
            for (int i = 0; i < items.Count(); i++)
            {
                if (items[i].IsTheDuplicate == true)
                {
                    var e = GetItem(items[i]);
                    for (int j = i + 1; j < items.Count(); j++)
                    {
                        if (items[j].IsTheDuplicate == true)
                        {
                            break;
                        }
                        e.Add(GetItem(items[j]));
                    }
                    root.Add(e);
                }
            }
            return root;
        }

        // Exports non-zero results
        public void Export(string strFullPath, long nFileID)
        {
            // The logger is created outside the try block so the catch can still record a failure
            // against this file.
            var log = new DBLogger("UpdateIsDuplicate Report");
            try
            {
                log.FileID = nFileID;
                log.Subject = X9Common.DisplayFileName(strFullPath);
                log.AuditType = EAuditType.Export;
                var q = new X9Query(this.DBConnection);
                var o = new QueryOptions();
                // Caps the query at 100 rows, so larger duplicate sets are cut short in the
                // report.
                o.Top = 100;
                var items = q.GetDuplicateItemDetail(o, EByID.FileID, nFileID);
                // An empty result leaves no file on disk and logs no information message.
                if (items.Count == 0)
                {
                    return;
                }

                // Started after the query, so the logged duration covers only building and writing
                // the XML.
                var benchmark = new Benchmark();
                XElement doc = this.GetItems(items);
                var writer = XmlWriter.Create(strFullPath);
                doc.WriteTo(writer);
                writer.Close();
                log.Benchmark = benchmark.Duration;
                log.LogInformationMessage("Created duplicate item report");
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so callers cannot tell a failed export from a
                // skipped one.
                log.LogErrorMessage(ex);
            }
        }

    }

}
