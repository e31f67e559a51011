using System;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Defines a reservation and an enumerated type for how that reservation should work.
    /// If you need to release a reservation:
    ///     SingleItemByUser: Set the item, and user fields
    ///     AllItemsByUser: Set only the user setting
    ///     AllItems: Set no IDs or flags.
    /// </summary>
    public class Reservation
    {
        /// <summary>
        /// Chooses which reservations a release affects, and with that which of the id fields below
        /// apply.
        /// </summary>
        public enum ReleaseType
        {
            SingleItemByUser,
            SingleItem,
            AllItemsByUser,
            AllItems,
            AllItemsByBatch,
            AllItemsByTransaction          
        }

        public long? ItemId { get; set; }
        /// <summary>
        /// UserId and UserName can only be set from inside this assembly.
        /// </summary>
        public int? UserId { get; internal set; }
        public long? BatchId { get; set; }
        public string UserName { get; internal set; }
        public ReleaseType RelType { get; set; }
        public bool Reserved { get; set; }
        public DateTime? ReservationDateTime { get; set; }
        public long? TransactionId { get; set; }

        public Reservation()
        {
            // A new reservation defaults to releasing one item for one user, and is not reserved.
            RelType = ReleaseType.SingleItemByUser;
            Reserved = false;
        }
    }
}
