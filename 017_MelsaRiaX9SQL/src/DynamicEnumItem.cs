/*
 * Wraps one entry of a DynamicEnum as an object that can be read as an id, a name or a set of
 * attached attributes. The entry lives in an internal DynamicEnum.Item that stays null until id or
 * name is set. Both setters check the value against the owning enum, fill id and name together,
 * and throw for values the enum does not contain. Every attribute property reads straight from
 * that Item and throws while it is null. So an item built without an id must have its id or name
 * set before it is converted to int or string or its attributes are read.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// This represents a single item in a dynamic enum
    /// </summary>
    public abstract class DynamicEnumItem
    {
        /// <summary>
        /// The owning enum; the id and name setters consult it to validate a value and to look up
        /// the matching name or id.
        /// </summary>
        protected DynamicEnum Enum { get; set; }
        
        /// <summary>
        /// The undelying item
        /// </summary>
        internal DynamicEnum.Item Item { get; set; }

        

        /// <summary>
        /// Construct with an id
        /// </summary>
        /// <param name="de"></param>
        /// <param name="id"></param>
        public DynamicEnumItem(DynamicEnum de, int id)
        {
            // Enum must be assigned before id, because the id setter calls Enum.Contains and
            // Enum.GetName.
            Enum = de;
            // An id the enum does not contain makes the setter throw, so construction fails; a
            // null id returns from the setter early and leaves Item null.
            this.id = id; //Sets Item to non-null            
        }

        /// <summary>
        /// Construct without an id.  Use name to set id.
        /// </summary>
        /// <param name="de"></param>
        public DynamicEnumItem(DynamicEnum de)
        {
            // Item stays null here, so name, Text and the other attribute properties throw until
            // id or name is assigned.
            Enum = de;
        }

        /// <summary>
        /// Yields null while no Item is set, because the id getter derives its value from Item.
        /// </summary>
        public static implicit operator int? (DynamicEnumItem e)
        {
            return e.id;
        }

        /// <summary>
        /// Reads id.Value, so an item whose id was never set throws InvalidOperationException here
        /// rather than converting to a default.
        /// </summary>
        public static implicit operator int(DynamicEnumItem e)
        {
            return e.id.Value;
        }

        /// <summary>
        /// Goes through the name getter, which throws when Item is null instead of returning null.
        /// </summary>
        public static implicit operator string(DynamicEnumItem e)
        {
            return e.name;
        }

        /// <summary>
        /// Negation of == under the same null rules: null against null is not unequal, and null
        /// against an item is.
        /// </summary>
        public static bool operator !=(DynamicEnumItem dei1, DynamicEnumItem dei2)
        {
            try
            {
                if ((object)dei1 == null)
                    return (object)dei2 != null;
                return !dei1.Equals(dei2);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// The casts to object compare references, so two null operands are equal and one null
        /// operand makes them differ. Otherwise the result comes from Equals on the left operand.
        /// </summary>
        public static bool operator ==(DynamicEnumItem dei1, DynamicEnumItem dei2)
        {
            try
            {
                if ((object)dei1 == null)
                    return (object)dei2 == null;
                return dei1.Equals(dei2);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Items are equal when their ids match as nullable ints. Two items that both have no id
        /// therefore compare equal, and an item never equals null.
        /// </summary>
        public override bool Equals(object o)
        {
            if (o == null)
                return false;

            DynamicEnumItem other = (DynamicEnumItem)o;
            if (id == other.id)
                return true;
            else
                return false;
        }

        public override string ToString()
        {
            // Returns the numeric id as text, not the name, and null when no id is set.
            return id == null ? null : id.ToString();
        }

        public override int GetHashCode()
        {
            // A constant keeps equal items, which share an id, at equal hash codes whatever Item
            // holds. Every item lands in the same bucket of a hash-based collection.
            return 0;
        }

        #region Properties

        /// <summary>
        /// The id for this enum
        /// </summary>
        public int? id
        {
            get
            {
                // Derived from Item rather than stored, so id and name are always read from the
                // same entry.
                return Item == null ? null : new int?(Item.id);
            }
            set
            {
                //Can't get the name so just return
                if (value == null)
                    return;

                // For example, setting 5 when the enum contains 5 creates Item if needed and
                // stores 5 with the name Enum.GetName(5) returns. An id not in the enum throws and
                // leaves any existing Item unchanged.
                if (Enum.Contains(value))
                {
                    //Get the item if we don't have it yet
                    if (Item == null)
                        Item = new DynamicEnum.Item();

                    Item.id = value.Value;
                    Item.name = Enum.GetName(value.Value);
                }
                else
                {
                    throw new Exception(string.Format("Value ({0} not in enum)", value));
                }
            }
        }

        /// <summary>
        /// The name for this enum
        /// </summary>
        public string name
        {
            get
            {
                if (Item == null)
                    throw new Exception("Name is null");
                return Item.name;
            }
            set
            {
                // Mirror of the id setter: the name is checked with Enum.Contains, the id comes
                // from Enum.GetId, and the name is stored as given.
                if (Enum.Contains(value))
                {
                    //Get the item if we don't have it yet
                    if (Item == null)
                        Item = new DynamicEnum.Item();

                    Item.id = Enum.GetId(value).Value;
                    Item.name = value;
                }
                else
                {
                    throw new Exception(string.Format("Name ({0} not in enum)", value));
                }
            }
        }

        /// <summary>
        /// This is the text associated with the id
        /// </summary>
        /// <remarks>eg the list of id-to-text mappings in the XML string are 'foo'='Hello World', 'bar'='whatever',  This will  return 'Hello World' when the id is set to 'foo'</remarks>
        public string Text
        {
            // Like every attribute property below it, this reads from Item and throws a plain
            // Exception while neither id nor name has been set.
            get
            {
                if (Item == null)
                    throw new Exception("Item is null");
                return Item.text;
            }
        }

        public string CompletedText
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for CompletedText");
                return Item.CompletedText;
            }
        }

        public bool ShowOnReport
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for ShowOnReport");
                return Item.ShowOnReport;
            }
        }

        public bool MoveNext
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for MoveNext");
                return Item.MoveNext;
            }
        }

        public EReviewAction? DefaultReviewAction
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for DefaultReviewAction");
                return Item.DefaultReviewAction;
            }
        }

        public bool AllowBusinessUserGroup
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for AllowBusinessUserGroup");
                return Item.AllowBusinessUserGroup;
            }
        }
        public bool AllowBusinessSuperUserGroup
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for AllowBusinessSuperUserGroup");
                return Item.AllowBusinessSuperUserGroup;
            }
        }
        public bool AllowSystemSuperUserGroup
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for AllowSystemSuperUserGroup");
                return Item.AllowSystemSuperUserGroup;
            }
        }
        public bool AllowSystemAdminUserGroup
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for AllowSystemAdminUserGroup");
                return Item.AllowSystemAdminUserGroup;
            }
        }
        public bool AllowSavingsAndCheckingUserGroup
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for allowSavingsAndCheckingUserGroup");
                return Item.AllowSavingsAndCheckingUserGroup;
            }
        }
        public bool AllowSavingsAndCheckingSuperUserGroup
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for allowSavingsAndCheckingSuperUserGroup");
                return Item.AllowSavingsAndCheckingSuperUserGroup;
            }
        }
        public ECloseStatus? DefaultCloseStatus
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null for DefaulCloseStatus");
                return Item.DefaultCloseStatus;
            }
        }

        public EAdjustType Adjust
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null");
                return Item.Adjust;
            }
        }

        public IEnumerable<EItemStatus> SubQueues
        {
            get
            {
                if (Item == null)
                    throw new Exception("Item is null");
                // ToArray returns a new array, so callers cannot change Item.SubQueues through the
                // result.
                return Item.SubQueues.ToArray();
            }
        }
        #endregion Properties
    }
}
