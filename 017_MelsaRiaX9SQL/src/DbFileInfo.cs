using System;
using System.Data.SqlClient;
using System.IO;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Basic record
    /// </summary>
    public class DbFileInfo
    {
        public long? FileID { get; set; }

        /// <summary> unique file name </summary>
        public long? FileRef { get; set; }

        /// <summary> Original file name </summary>
        public string FileName { get; set; }

        /// <summary> Folder holding the file </summary>
        public string FileURL { get; set; }

        public DateTime? RecordedDateTime { get; set; }

        public int? ItemCount { get; set; }

        public int? ReturnItemCount { get; set; }

        /// <summary>
        /// Combines file name and path to get full windows path
        /// </summary>
        public string FullFileName
        {
            // Null when either part is null. If combining fails, for example on invalid path
            // characters, the error is logged and null is returned.
            get
            {
                if ((FileName != null) && (FileURL != null))
                {
                    try
                    {
                        return Path.Combine(FileURL, FileName);
                    }
                    catch (Exception ex)
                    {
                        new DBLogger().LogErrorMessage(ex);
                    }
                }
                return null;
            }
        }
    }

}
