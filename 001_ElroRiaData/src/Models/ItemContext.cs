/*
 * Builds an Item extension holding batch, file, transaction and user display fields from the
 * current row of an IDataReader. The constructor copies each field only when its column exists in
 * the row and is not DBNull, so one constructor can serve queries that return different column
 * sets. Every property except Policies has a protected setter, so outside code fills them only
 * through this reader path. A read or conversion error is logged and swallowed rather than thrown.
 */
using ElroRia.Data;
using ElroRia.Data.Types;
using System;
using System.ComponentModel;
using System.Data;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Extension of the Item object to include more properties active for the egen user.
    /// </summary>
    public class ItemContext : Item
    {
        /// <summary>
        /// ReviewUserName
        /// </summary>
        public string ReviewUserName { get; protected set; }

        /// <summary>
        /// LastAccessUserName
        /// </summary>
        public string LastAccessUserName { get; protected set; }

        /// <summary>
        /// InUseUserName
        /// </summary>
        public string InUseUserName { get; protected set; }

        /// <summary>
        /// InUseUserId
        /// </summary>
        public int? InUseUserId { get; protected set; }

        /// <summary>
        /// DuplicateSequence
        /// </summary>
        public long? DuplicateSequence { get; protected set; }

        /// <summary>
        /// The name of the batch in which the icl exists.
        /// </summary>
        [Description("Batch Name")]
        public string BatchName { get; protected set; }

        /// <summary>
        /// TransactionName
        /// </summary>
        public string TransactionName { get; protected set; }

        /// <summary>
        /// FileName
        /// </summary>
        public string FileName { get; protected set; }

        /// <summary>
        /// Policies associated with the checks.
        /// </summary>
        public string Policies { get; set; }

        /// <summary>
        /// BatchCreateDate
        /// </summary>
        public DateTime? BatchCreateDate { get; protected set; }

        /// <summary>
        /// FileDateCreated
        /// </summary>
        public DateTime? FileDateCreated { get; protected set; }

        /// <summary>
        /// BatchApprovedUser
        /// </summary>
        public string BatchApprovedUser { get; protected set; }

        /// <summary>
        /// BatchApprovedDate
        /// </summary>
        public DateTime? BatchApprovedDate { get; protected set; }

        /// <summary>
        /// SectionCode
        /// </summary>
        public string SectionCode { get; protected set; }

        /// <summary>
        /// BatchStatus
        /// </summary>
        public BatchStatus? BatchStatus { get; protected set; }

        /// <summary>
        /// Constructor for Data Reader
        /// </summary>
        /// <param name="reader">Data Reader</param>
        public ItemContext(IDataReader reader)
        {
            // Any exception from a column lookup or conversion goes to the catch below and the
            // constructor still returns, so properties read before the failing column keep their
            // values and later ones stay null.
            try
            {
                // A null reader yields an object whose properties here are all left null.
                if (reader == null)
                    return;

                // The HasColumn test lets a query leave the column out, and the IsDBNull test
                // keeps DBNull from reaching ToString or Convert; either case leaves the property
                // null.
                if (reader.HasColumn("ReviewUserName") && !reader.IsDBNull(reader.GetOrdinal("ReviewUserName")))
                    this.ReviewUserName = reader["ReviewUserName"].ToString();

                if (reader.HasColumn("LastAccessUserName") && !reader.IsDBNull(reader.GetOrdinal("LastAccessUserName")))
                    this.LastAccessUserName = reader["LastAccessUserName"].ToString();

                if (reader.HasColumn("InUseUserName") && !reader.IsDBNull(reader.GetOrdinal("InUseUserName")))
                    this.InUseUserName = reader["InUseUserName"].ToString();

                // Convert.ToInt32 accepts any numeric value the provider returns, but a value
                // outside Int32 range throws and lands in the catch.
                if (reader.HasColumn("InUseUserId") && !reader.IsDBNull(reader.GetOrdinal("InUseUserId")))
                    this.InUseUserId = Convert.ToInt32(reader["InUseUserId"]);

                if (reader.HasColumn("DuplicateSequence") && !reader.IsDBNull(reader.GetOrdinal("DuplicateSequence")))
                    this.DuplicateSequence = Convert.ToInt64(reader["DuplicateSequence"]);

                if (reader.HasColumn("BatchName") && !reader.IsDBNull(reader.GetOrdinal("BatchName")))
                    this.BatchName = reader["BatchName"].ToString();

                if (reader.HasColumn("TransactionName") && !reader.IsDBNull(reader.GetOrdinal("TransactionName")))
                    this.TransactionName = reader["TransactionName"].ToString();

                // The PolicyAccount column fills the Policies property, so the column name and
                // property name differ here.
                if (reader.HasColumn("PolicyAccount") && !reader.IsDBNull(reader.GetOrdinal("PolicyAccount")))
                    this.Policies = reader["PolicyAccount"].ToString();

                if (reader.HasColumn("BatchCreateDate") && !reader.IsDBNull(reader.GetOrdinal("BatchCreateDate")))
                    this.BatchCreateDate = Convert.ToDateTime(reader["BatchCreateDate"]);

                if (reader.HasColumn("Filename") && !reader.IsDBNull(reader.GetOrdinal("Filename")))
                    this.FileName = reader["Filename"].ToString();

                if (reader.HasColumn("FileDateCreated") && !reader.IsDBNull(reader.GetOrdinal("FileDateCreated")))
                    this.FileDateCreated = Convert.ToDateTime(reader["FileDateCreated"]);

                if (reader.HasColumn("BatchApprovedDate") && !reader.IsDBNull(reader.GetOrdinal("BatchApprovedDate")))
                    this.BatchApprovedDate = Convert.ToDateTime(reader["BatchApprovedDate"]);

                // The raw name is stored first and is shortened only when it has visible
                // characters, so an empty or whitespace value is kept as read.
                if (reader.HasColumn("BatchApprovedUser") && !reader.IsDBNull(reader.GetOrdinal("BatchApprovedUser")))
                {
                    this.BatchApprovedUser = reader["BatchApprovedUser"].ToString();
                    if (!string.IsNullOrWhiteSpace(this.BatchApprovedUser))
                    {
                        this.BatchApprovedUser = ElroRia.Data.Models.User.GetShortName(this.BatchApprovedUser);
                    }
                }

                if (reader.HasColumn("SectionCode") && !reader.IsDBNull(reader.GetOrdinal("SectionCode")))
                    this.SectionCode = reader["SectionCode"].ToString();

                // A C# enum cast does not check that the value is defined, so an unknown stored
                // number becomes an undefined BatchStatus value rather than an error.
                if (reader.HasColumn("BatchStatus") && !reader.IsDBNull(reader.GetOrdinal("BatchStatus")))
                    this.BatchStatus = (BatchStatus)Convert.ToInt32(reader["BatchStatus"]);
            }
            catch (Exception ex)
            {
                // Callers therefore get a partly filled object after a failure and should not
                // assume every column was read.
                Logger.LogSimpleError(ex, "Error reading item context");
            }
        }
    }
}
