/*
 * Holds one archived item's details: the archive file name, business date, identifiers, amount,
 * return codes and the offsets and lengths of its front and rear image data. WriteToFile writes
 * these as a single comma-and-space separated line on a TextWriter. FullFileName builds the
 * archive path from X9Archive.SystemArchiveDir and FileName.
 */
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.ICL;
using System;
using System.IO;
using System.Linq;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// This class is used by the copy  file archiving code.  It is conveniently designed to write to and read from a file.
    /// </summary>
    public class ImageArchiveItemInfo
    {
        public string FileName { get; set; }            //.7z file that contains the image
        public string FullFileName                      //full path of .7z file
        {
            get
            {
                // This is recomputed on every read, so it follows any later change to FileName or
                // to the archive directory.
                return Path.Combine(X9Archive.SystemArchiveDir, FileName);
            }
            // Assigned values are discarded, so the path can only be changed through FileName.
            set { }
        }
        public string TracerSequenceNum { get; set; }   // as submitted
        public DateTime CashLetterBusinessDate { get; set; }
        public string AccountNumber { get; set; }
        public string CheckNumber { get; set; }         // as submitted
        public string ReturnCode { get; set; }
        public string CatalystReturnCode { get; set; }
        public decimal? ItemAmount { get; set; }           // as submitted
        public long? FrontImageDataIndex { get; set; }      //offset in uncompressed file
        public int? FrontImageDataLength { get; set; }      //length of field
        public long? RearImageDataIndex { get; set; }       //offset in uncompressed file
        public int? RearImageDataLength { get; set; }       //length of field
        public DateTime? ReturnDateTime { get; set; }
        /// <summary>
        /// ctor
        /// </summary>
        public ImageArchiveItemInfo()
        {
        }
        /// <summary>
        /// Fields go out in a fixed order: file name, business date, tracer, check, account,
        /// amount, front index, front length, rear index, rear length, return code, catalyst code,
        /// return date, return time. Values are not quoted or escaped, so a comma inside a value
        /// adds an extra field. Null nullable values go through Write(object) and write nothing.
        /// </summary>
        public void WriteToFile(TextWriter tw)
        {
            try
            {
                tw.Write(this.FileName);
                tw.Write(", ");
                tw.Write(this.CashLetterBusinessDate.ToYYYYMMDD());
                tw.Write(", ");
                tw.Write(this.TracerSequenceNum);
                tw.Write(", ");
                tw.Write(this.CheckNumber);
                tw.Write(", ");
                tw.Write(this.AccountNumber);
                tw.Write(", ");
                tw.Write(this.ItemAmount);
                tw.Write(", ");
                tw.Write(this.FrontImageDataIndex);
                tw.Write(", ");
                tw.Write(this.FrontImageDataLength);
                tw.Write(", ");
                tw.Write(this.RearImageDataIndex);
                tw.Write(", ");
                tw.Write(this.RearImageDataLength);
                tw.Write(", ");
                tw.Write(this.ReturnCode);
                tw.Write(", ");
                tw.Write(this.CatalystReturnCode);
                tw.Write(", ");
                // The separator is written even when there is no return date, so every line keeps
                // 14 fields, with the last two empty.
                if(this.ReturnDateTime.HasValue)
                {
                    tw.Write(this.ReturnDateTime.Value.ToYYYYMMDD());
                }
                tw.Write(", ");
                if(this.ReturnDateTime.HasValue)
                {
                    tw.Write(this.ReturnDateTime.Value.ToHHMMSS());
                }
                tw.WriteLine();
            }
            catch(Exception e)
            {
                // A write can fail partway through, leaving part of a line in the writer. The
                // original exception is kept as the inner exception.
                throw new Exception("Unable to write ImageArchiveItemInfo to file", e);
            }
        }
        public void ReadFromFile(TextReader tr)
        {
        }
    }
}
