/*
 * Holds the files for one cash-letter date and renders them for display. Setting CashLetterDate
 * runs a query for all matching files and replaces the cached list. The string properties join
 * that list into comma-separated IDs or into names and statuses separated by HTML line breaks, and
 * IsProcessing is derived from the status text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using MelsaRia.X9SQL.Query;

public class ExportImagesItem
{
    public ExportImagesItem(DateTime CLDate)
    {
        this.CashLetterDate = CLDate;
    }

    private DateTime _cashLetterDate;
    public DateTime CashLetterDate
    {
        get { return _cashLetterDate; }
        // The query runs on every assignment, including the one in the constructor, so the list
        // always matches the date last set.
        set
        {
            _cashLetterDate = value;
            var x9Query = GaltaVia.Globals.NewX9Query();
            var options = new QueryOptions();
            options.QueryRows = EQueryRows.All;

            // Record the result in order to determine if it is still processing
            _fileDetailList = x9Query.GetFiles(options, _cashLetterDate, true);
        }
    }

    private List<MelsaRia.X9SQL.Query.FileDetail> _fileDetailList = new List<MelsaRia.X9SQL.Query.FileDetail>();
    public List<MelsaRia.X9SQL.Query.FileDetail> FileDetailList
    {
        get { return _fileDetailList; }

    }

    public string FileIDList
    {
        get
        {
            var sb = new StringBuilder();

            // Joins the IDs with commas: files 3 and 7 give "3,7", and an empty list gives an
            // empty string.
            foreach (var file in _fileDetailList)
            {
                if (sb.Length == 0)
                {
                    sb.AppendFormat("{0}", file.FileID);
                }
                else
                {
                    sb.AppendFormat("{1}{0}", file.FileID, ",");
                }
            }
            return sb.ToString();
        }
    }

    public string FileListing
    {
        get
        {
            var sb = new StringBuilder();

            // Same pattern as FileIDList, but the names are separated by HTML line breaks for
            // display.
            foreach (var file in _fileDetailList)
            {
                if (sb.Length == 0)
                {
                    sb.AppendFormat("{0}", file.FileName);
                }
                else
                {
                    sb.AppendFormat("{1}{0}", file.FileName, "<br />");
                }
            }
            return sb.ToString();
        }
    }

    public string IsProcessingListing
    {
        get
        {
            var sb = new StringBuilder();

            foreach(var file in _fileDetailList)
            {
                 if (sb.Length > 0) { sb.Append("<br />"); }
                 // A null IsProcessing counts as "OK"; only an explicit true shows "Processing".
                 sb.AppendFormat("{0}", (file.IsProcessing.HasValue && file.IsProcessing.Value ? true : false) ? "Processing" : "OK");
            }
            return sb.ToString();
        }
    }

    public bool IsProcessing
    {
        // True when at least one file shows "Processing". The check searches the rendered text, so
        // it depends on the two labels used in IsProcessingListing.
        get { return IsProcessingListing.Contains("Processing"); }
    }

}
