/*
 * Holds an item's ID in one of three slots (forward, return or credit) and records the active slot
 * in ItemType. Every setter and constructor goes through Init, which treats 0 and -1 as no ID.
 * Init clears all slots before storing a real ID, so at most one slot ever holds a value. ID and
 * IsSet read the active slot, and the AsNeg1 properties present a missing ID as -1.
 */
namespace MelsaRia.X9SQL
{
    public class ItemIdentifier
    {
        public long? ForwardItemID { get { return AsNull(_ForwardItemID); } set { Init(EItemType.ForwardItem, value); } }
        private long? _ForwardItemID;

        public long ForwardItemIDAsNeg1 { get { return AsNeg1(_ForwardItemID); } }

        public long? ReturnItemID { get { return AsNull(_ReturnItemID); } set { Init(EItemType.ReturnItem, value); } }
        private long? _ReturnItemID;

        public long ReturnItemIDAsNeg1 { get { return AsNeg1(_ReturnItemID); } }

        public long? CreditItemID { get { return AsNull(_CreditItemID); } set { Init(EItemType.CreditItem, value); } }
        private long? _CreditItemID;

        public long CreditItemIDAsNeg1 { get { return AsNeg1(_CreditItemID); } }

        [System.Xml.Serialization.XmlIgnore] // set by the ID setters (Init); its internal setter stops the web service serializer
        public EItemType ItemType { get; internal set; }

        public long IDAsNeg1 { get { return AsNeg1(ID); } }

        /// <summary>
        /// Reads the slot chosen by ItemType. ForwardItem and any other value fall to the forward
        /// slot. That includes value 0, which an instance from the parameterless constructor keeps,
        /// because Init with a null ID never sets ItemType.
        /// </summary>
        public long? ID
        {
            get
            {
                long? id = null;
                switch (ItemType)
                {
                    case EItemType.ReturnItem:
                        id = AsNull(ReturnItemID);
                        break;
                    case EItemType.CreditItem:
                        id = AsNull(CreditItemID);
                        break;
                    default:
                        id = AsNull(ForwardItemID);
                        break;
                }
                return id;
            }
        }

        public bool IsSet
        {
            get
            {
                if (ID.HasValue)
                {
                    return true;
                }
                return false;
            }
        }

        public ItemIdentifier(EItemType type, long? id)
        {
            Init(type, id);
        }

        public ItemIdentifier()
        {
            Init(EItemType.ForwardItem, null);
        }

        /// <summary>
        /// Each assignment runs Init in turn. For example, with (5, 7, null), 5 sets the forward
        /// slot and the type Forward. Then 7 clears all slots and sets the return slot and the type
        /// Return. Finally null clears only the credit slot, leaving return ID 7 as the only value.
        /// </summary>
        public ItemIdentifier(long? forwardItemID, long? returnitemID, long? creditItemID)
        {
            ForwardItemID = forwardItemID;
            ReturnItemID = returnitemID;
            CreditItemID = creditItemID;
        }

        /// <summary>
        /// Maps null and 0 to -1 and passes -1 through unchanged; for example, 0 becomes -1, null
        /// becomes -1 and 42 stays 42.
        /// </summary>
        long AsNeg1(long? id)
        {
            // Used for places close to the data which doesn't like null.
            if (id == 0) id = null;
            return id ?? -1;
        }

        long? AsNull(long? id)
        {
            // Normalize all settings which don't like either -1 or 0.
            if (id == -1 || id == 0) id = null;
            return id;
        }

        public void Init(EItemType type, long? id)
        {
            if (id == -1 || id == 0) id = null; // For some reason, LINQ wants both. It might not be needed any longer.

            if (id != null)
            {
                _CreditItemID = null;
                _ReturnItemID = null;
                _ForwardItemID = null;
                // A type of 0 is stored as ForwardItem, matching the slot that the default switch
                // branch writes.
                if (type == 0)
                {
                    ItemType = EItemType.ForwardItem;
                }
                else
                {
                    ItemType = type;
                }
            }

            // A null ID only clears this type's slot and leaves ItemType and the other slots
            // untouched.
            switch (type)
            {
                case EItemType.CreditItem:
                    _CreditItemID = id;
                    break;
                case EItemType.ReturnItem:
                    _ReturnItemID = id;
                    break;
                default:
                    _ForwardItemID = id;
                    break;
            }
        }
    }
}
