/*
 * Builds a Batch carrying only its four user names, copying each constructor argument into the
 * matching inherited property.
 */
using ElroRia.Data.Models;

namespace ElroRia.Data.Persistence {
    internal class BatchUserNames : Batch {
        /// <summary>
        /// Null or empty names are stored as given.
        /// </summary>
        public BatchUserNames(string createdByUserName, string approvedByUserName, string reservedByUserName, string lastUserName) {
            CreatedByUserName = createdByUserName;
            ApprovedByUserName = approvedByUserName;
            ReservedByUserName = reservedByUserName;
            LastUserName = lastUserName;
        }
    }
}
