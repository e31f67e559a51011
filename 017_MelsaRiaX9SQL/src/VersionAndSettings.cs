/*
 * Holds version text and system-wide settings in one object. Most members are nullable, so a
 * setting that was never filled stays null instead of taking a default.
 */
using System;
using System.Data.SqlClient;


namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Version and database setting
    /// </summary>
    public class VersionAndSettings
    {
        public String Version { get; set; }
        public bool? TraceSQL { get; set; }
        public ESystemMode? SystemMode { get; set; }

        public bool? IfAuxIsNullUseRTandOnUsOnly { get; set; }
        public string Vendors { get; set; }
	    public String BusinessUnits { get; set; }

        public int? CompleteItemCategoryID { get; set; }
        public int? CompletedItemStatus { get; set; }
        public int? RedepositOrReturnItemCategoryID { get; set; }
        public int? RedepositItemStatus { get; set; }

        /// <summary>
        /// Unlike the nullable members, this flag starts as false, which the constructor sets
        /// explicitly.
        /// </summary>
        public bool UpdateSubCategoryItemStatuses { get; set; }
        public EItemStatus?[] SubCategoryItemStatus { get; set; }

        public decimal? FeeAmount { get; set; }

        public int? WebsiteUserID { get; set; }
        public int? ServiceUserID { get; set; }
        public int? DatabaseUserID { get; set; }

        public String SystemShortName { get; set; }
        public bool? DoingMaintenance { get; set; }
        public int? SQLMonitorPercentOfTimeout { get; set; }

        public VersionAndSettings()
        {
            UpdateSubCategoryItemStatuses = false;
            // The constructor always allocates eight slots, each null until filled, so the array
            // is never null on a new instance. Any index outside 0 to 7 throws.
            SubCategoryItemStatus = new EItemStatus?[8];
        }
    }
}
