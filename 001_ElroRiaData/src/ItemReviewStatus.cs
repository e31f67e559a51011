/*
 * Holds the display labels for item statuses and fixed groups of statuses used for filtering and
 * user choices.
 */
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using System.Collections.Generic;
using System.IO;

namespace ElroRia.Data
{
    public class ItemReviewStatus
    {
        /// <summary>
        /// Static and writable, so it is shared by all callers; it covers the same six statuses
        /// that AllItemStatuses returns.
        /// </summary>
        public static Dictionary<ItemStatus, string> DisplayText = new Dictionary<ItemStatus, string>()
        {
            {ItemStatus.NoStatus, "No Status"},
            {ItemStatus.WaitingForReview, "Waiting Review"},
            {ItemStatus.ReadyForExport, "Accept"},
            {ItemStatus.Exclusion, "Reject"},
            {ItemStatus.Captured, "Captured"},
            {ItemStatus.ExportComplete, "Cash Letter File Complete"},
        };
        /// <summary>
        /// Each get builds a new list, so a caller that changes the result does not affect other
        /// callers. The two properties below work the same way.
        /// </summary>
        public static List<ItemStatus> WaitingForICLIncludingExceptions
        {
            get 
            {
                return new List<ItemStatus>() {
                ItemStatus.WaitingForReview,
                ItemStatus.ReadyForExport
                };
            }
        }
        public static List<ItemStatus> ExportCompleteIncludingExceptions
        {
            get
            {
                return new List<ItemStatus>() {
                ItemStatus.WaitingForReview,
                ItemStatus.ExportComplete
                };
            }
        }
        public static List<ItemStatus> AllItemStatuses
        {
            get
            {
                return new List<ItemStatus>() {
                ItemStatus.NoStatus,
                ItemStatus.Captured,
                ItemStatus.Exclusion,
                ItemStatus.ExportComplete,
                ItemStatus.ReadyForExport,
                ItemStatus.WaitingForReview
                };
            }
        }

        /// <summary>
        /// Only Exclusion, ReadyForExport and WaitingForReview can be chosen. NoStatus, Captured,
        /// ExportComplete and any other value return false.
        /// </summary>
        public static bool IsItemStatusValidForUserSelection(ItemStatus itemStatus)
        {
            if (itemStatus == ItemStatus.Exclusion ||
                itemStatus == ItemStatus.ReadyForExport ||
                itemStatus == ItemStatus.WaitingForReview)
            {
                return true;
            }
            return false;
        }
    }
}
