/*
 * Keeps a customizable set of named values, each indexed both by integer id and by name, with
 * per-value settings such as report visibility, move-next behavior, close and review defaults,
 * sub-queues and user-group permissions. Values are registered through the Add overloads, either
 * as plain id/name/text or from an XElement whose attributes override defaults. Each accepted add
 * also calls the subclass's AddToList, which wraps the stored Item in a typed object and appends
 * it to a list that foreach walks. Getters never throw on an unknown id; they return null, an
 * empty list or a fixed fallback. DynItemStatus can also bind a hard-coded EItemStatus,
 * registering it in X9Settings.AllItemStatuses on first use.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using MelsaRia.Internal.Extensions;
using System.Collections;

namespace MelsaRia.X9SQL {

// PURPOSE: The name and id on most items is no longer hard coded within the application allowing them to be customized on a per client bases.

public abstract class DynamicEnum {
    //Used to find unique id from a value
    Dictionary<string, Item>    m_ByValue;

    //Used to find specific status information on an item
    internal Dictionary<int, Item>    m_ById;

    /// <summary>
    /// Called only after the item is in both dictionaries, so an override can fetch it with
    /// GetItem(id); each accepted add calls it exactly once.
    /// </summary>
    protected abstract void AddToList(int id);
        
    /// <summary>
    /// Both dictionaries use default comparers, so name lookups are case-sensitive.
    /// </summary>
    public DynamicEnum() {
        m_ByValue = new Dictionary<string, Item>();
        m_ById = new Dictionary<int, Item>();
    }
    /// <summary>
    /// All three collections are cleared together so the indexes and the wrapper list stay in step
    /// for a reload.
    /// </summary>
    public void Clear() {
        m_ById.Clear();
        m_ByValue.Clear();
        ClearList();
    }

    /// <summary>Empties the typed wrapper list AddToList fills, so a reload does not enumerate old wrappers.</summary>
    protected abstract void ClearList();

    /// <summary>
    /// Equals the number of names too, since each successful add inserts into both dictionaries.
    /// </summary>
    public int Count() => m_ById.Count();
    
    /// <summary>
    /// Duplicates are dropped silently: if the id or the name is already present, nothing is stored
    /// and AddToList is not called. Example: after Add(5,"Open","Open"), both Add(5,"Closed") and
    /// Add(6,"Open") do nothing.
    /// </summary>
    public void Add(int id, string name, string text) {
        var item = new Item(id, name, text);
        if (!m_ById.ContainsKey(id) && !m_ByValue.ContainsKey(name)) {
            m_ById.Add(id, item);
            m_ByValue.Add(name, item);
            AddToList(id);
        }
    }
    
    /// <summary>
    /// The display text defaults to the name.
    /// </summary>
    public void Add(int id,string name) {
        Add(id, name, name);
    }

    /// <summary>
    /// No duplicate check here; Dictionary.Add throws on a repeated key. A duplicate name throws
    /// after the id entry is stored, so that id stays indexed with no name entry and no wrapper.
    /// </summary>
    internal void Add(Item item) {
        m_ById.Add(item.id, item);
        m_ByValue.Add(item.name, item);
        AddToList(item.id);
    }

    internal void Add(int id, string name, string text, XElement e, Item defaultItem) {
        Item item = new Item(id, name, text, e, defaultItem);
        Add(item);
    }

    /// <summary>
    /// new Item() carries the Init defaults, so missing showOnReport and moveNext attributes come
    /// out true and SubQueues an empty list.
    /// </summary>
    internal void Add(int id, string name, string text, XElement e) {
        Add(id, name, text, e, new Item());
    }

    //Used by classes that wrap this class to look up
    internal Item GetItem(int id) {
        // An unknown id returns a fresh default Item rather than null, so callers always get the
        // Init values.
        if (m_ById.Keys.Contains(id))
            return m_ById[id];
        return new Item();
    }

    /// <summary>
    /// Looks up by name, not by display text; an unregistered name gives null.
    /// </summary>
    public int? GetId(string value) {
        if (!m_ByValue.Keys.Contains(value))
            return null;
        return m_ByValue[value].id;
    }

    public string GetName(int id) {
        string ret = null;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].name;
        return ret;
    }

    public string GetText(int id) {
        string ret = null;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].text;
        return ret;
    }

    /// <summary>
    /// Also null for known items built without an XElement, since Init never sets CompletedText.
    /// </summary>
    public string GetCompletedText(int id) {
        string ret = null;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].CompletedText;
        return ret;
    }

    /// <summary>
    /// Unknown ids fall back to true, matching Init's default for ShowOnReport and MoveNext.
    /// </summary>
    public bool GetShowOnReport(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].ShowOnReport;
        return ret;
    }

    public bool GetMoveNext(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].MoveNext;
        return ret;
    }

    /// <summary>
    /// A known id returns the item's own list instance, so changes by the caller alter the stored
    /// item; an unknown id gets a new empty list.
    /// </summary>
    public List<EItemStatus> GetSubQueues(int id) {
        List<EItemStatus> ret = new List<EItemStatus>();
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].SubQueues;
        return ret;
    }

    public EReviewAction? GetDefaultReviewAction(int id) {
        EReviewAction? ret = null;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].DefaultReviewAction;
        return ret;
    }

    /// <summary>
    /// All six group getters fall back to true for an unknown id, while a registered item lacking
    /// the attribute is false for the SystemAdmin and SavingsAndChecking groups.
    /// </summary>
    public bool GetAllowBusinessUserGroup(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].AllowBusinessUserGroup;
        return ret;
    }
    public bool GetAllowSystemAdminUserGroup(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].AllowSystemAdminUserGroup;
        return ret;
    }
    public bool GetAllowSavingsAndCheckingUserGroup(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].AllowSavingsAndCheckingUserGroup;
        return ret;
    }
    public bool GetAllowSavingsAndCheckingSuperUserGroup(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].AllowSavingsAndCheckingSuperUserGroup;
        return ret;
    }
    public bool GetAllowBusinessSuperUserGroup(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].AllowBusinessSuperUserGroup;
        return ret;
    }
    public bool GetAllowSystemSuperUserGroup(int id) {
        bool ret = true;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].AllowSystemSuperUserGroup;
        return ret;
    }

    /// <summary>
    /// Null both for an unknown id and for a known item with no defaultCloseStatus attribute.
    /// </summary>
    public ECloseStatus? GetDefaultCloseStatus(int id) {
        ECloseStatus? ret = null;
        if (m_ById.Keys.Contains(id))
            ret = m_ById[id].DefaultCloseStatus;
        return ret;
    }
    
    /// <summary>
    /// A null id returns false before the cast, which would otherwise throw.
    /// </summary>
    public bool Contains(int? id) {
        if (id == null)
            return false;
        return m_ById.Keys.Contains((int)id);
    }

    /// <summary>
    /// Matches against names only, not display text.
    /// </summary>
    public bool Contains(string value) {
        return m_ByValue.Keys.Contains(value);
    }

    
    internal class Item {
        public int    id              { get; set; }
        public string name            { get; set; }
        public string text            { get; set; }

        public bool ShowOnReport      { get; set; } //Should this item be counted by the reports

        public bool MoveNext          { get; set; } //Should we move onto the next status in get next status 

        public EAdjustType Adjust     { get; set; } //Which types of adjustments can be performed on this item?

        public string CompletedText   { get; set; } //This is the text that shows when we pass this status
        
        public List<EItemStatus> SubQueues { get; set; }

        public ECloseStatus? DefaultCloseStatus { get; set; } //Status to close item when on this stage

        public EReviewAction? DefaultReviewAction { get; set; } //Review status to set item when on this stage
        
        public bool ForCompleted { get; set; }


        public bool AllowBusinessUserGroup { get; set; }
        public bool AllowBusinessSuperUserGroup { get; set; }
        public bool AllowSystemSuperUserGroup { get; set; }
        public bool AllowSystemAdminUserGroup { get; set; }
        public bool AllowSavingsAndCheckingUserGroup { get; set; }
        public bool AllowSavingsAndCheckingSuperUserGroup { get; set; }


        /// <summary>
        /// Each constructor runs this first; the XElement constructor then overwrites fields from
        /// attributes.
        /// </summary>
        void Init() {
            this.MoveNext = true;
            this.ShowOnReport = true;
            this.Adjust = EAdjustType.None;
            this.SubQueues = new List<EItemStatus>();
            this.DefaultCloseStatus = null;
            this.DefaultReviewAction = null;
            this.AllowBusinessUserGroup = true;
            this.AllowBusinessSuperUserGroup = true;
            this.AllowSystemSuperUserGroup = true;
            this.AllowSystemAdminUserGroup = false;
            this.AllowSavingsAndCheckingUserGroup = false;
            this.AllowSavingsAndCheckingSuperUserGroup = false;
        }
        public Item() {
            Init();
        }
        
        public Item(int id, string name) {
            Init();
            this.id = id;
            this.name = name;
            this.text = name;
        }

        public Item(int id,string name,string text) {
            Init();
            this.id = id;
            this.name = name;
            this.text = text;
        }

        /// <summary>
        /// Delegates with a fresh default Item, so attribute fallbacks are the Init values.
        /// </summary>
        public Item(int id,string name,string text,XElement e) : this(id, name, text, e, new Item()) { }

        public Item(int id,string name,string text,XElement e,Item defaultItem) { 
            Init();
            this.id = id;
            this.name = name;
            this.text = text; 

            // The second argument is passed as the fallback, taken from defaultItem for these two
            // flags.
            this.ShowOnReport = e.AttributeAsBool("showOnReport",defaultItem.ShowOnReport);
            this.MoveNext = e.AttributeAsBool("moveNext",defaultItem.MoveNext);
            // Adjust ignores defaultItem and always uses EAdjustType.None as its fallback.
            this.Adjust = X9Common.GetAttributeAsAdjust(e, EAdjustType.None);
            // The fallback is built from text: text "Review" gives "Completed Review".
            this.CompletedText = e.AttributeAsString("completedText","Completed " + text);

            // Shares the default item's list instance rather than copying it, so items built from
            // the same default hold one list.
            this.SubQueues = defaultItem.SubQueues;

            // A missing or empty attribute leaves the null set by Init; otherwise the string is
            // mapped through Defs.m_xmlToCloseStatus.
            string DefaultCloseStatus = e.AttributeAsString("defaultCloseStatus",null);
            if (!string.IsNullOrEmpty(DefaultCloseStatus))
                this.DefaultCloseStatus = Defs.m_xmlToCloseStatus[DefaultCloseStatus];

            string defaultAction = e.AttributeAsString("defaultAction",null);
            if (!string.IsNullOrEmpty(defaultAction))
                this.DefaultReviewAction = Defs.m_xmlToReviewAction[defaultAction];
            
            // Group flags do not consult defaultItem; their fixed fallbacks match Init.
            this.AllowBusinessUserGroup = e.AttributeAsBool("allowBusinessUserGroup", true);
            this.AllowBusinessSuperUserGroup = e.AttributeAsBool("allowBusinessSuperUserGroup", true);
            this.AllowSystemSuperUserGroup = e.AttributeAsBool("allowSystemSuperUserGroup", true);
            this.AllowSystemAdminUserGroup = e.AttributeAsBool("allowSystemAdminUserGroup", false);
            this.AllowSavingsAndCheckingUserGroup = e.AttributeAsBool("allowSavingsAndCheckingUserGroup", false);
            this.AllowSavingsAndCheckingSuperUserGroup = e.AttributeAsBool("allowSavingsAndCheckingSuperUserGroup", false);
        }
    }
}
    //I created these little enum type lists so we still have some type safety.
    //The constraint is that you have to insure these items EXIST before you
    //use them.
    public class DynItemStatuses : DynamicEnum, IEnumerable<DynItemStatus> {
        /// <summary>
        /// Holds wrappers in the order adds were accepted, which is the enumeration order.
        /// </summary>
        List<DynItemStatus> dynItems = new List<DynItemStatus>();
        protected override void ClearList() => dynItems.Clear();
        /// <summary>
        /// The parameterless wrapper constructor binds to X9Settings.AllItemStatuses whichever
        /// instance calls this; Item is then set to the stored record.
        /// </summary>
        protected override void AddToList(int id) {
            var item = GetItem(id);
            var s = new DynItemStatus();
            s.Item = item;
            dynItems.Add(s);
        }
        /// <summary>
        /// Explicit interface implementations: foreach works, but GetEnumerator is reached only
        /// through the interface.
        /// </summary>
        IEnumerator<DynItemStatus> IEnumerable<DynItemStatus>.GetEnumerator() => ((IEnumerable<DynItemStatus>)dynItems).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => ((IEnumerable<DynItemStatus>)dynItems).GetEnumerator();
    }
    public class DynItemStatus : DynamicEnumItem {
        public DynItemStatus() : base(X9Settings.AllItemStatuses) { }
        
        //This is here so we can create a valid type with a legal value
        public DynItemStatus(int id) : base(X9Settings.AllItemStatuses, id) { }
        
        //This is here so we can create a valid type with a legal value
        public DynItemStatus(EItemStatus e) : base(X9Settings.AllItemStatuses) {
            // Goes through the setter so the value is registered if absent.
            EItemStatus = e;
        }
        //This allows hard coded items to bind to the enum
        public EItemStatus? EItemStatus {
            get {
                // A null id yields null; otherwise the id is cast to the enum whether or not a
                // member has that value.
                return (EItemStatus?)id;
            }
            // Value must be non-null: null fails Contains and the cast to int then throws
            // InvalidOperationException. The value is registered with its numeric value as id and
            // its ToString as name; if that name already belongs to another id, Add drops it
            // silently, yet id is still assigned.
            set {
                //If their isn't a contained value create it
                if (!X9Settings.AllItemStatuses.Contains((int?)value))
                    X9Settings.AllItemStatuses.Add((int)value,value.ToString());
                id = (int?)value;
            }
        }
    }

    public class DynCloseStatuses : DynamicEnum, IEnumerable<DynCloseStatus> {
        List<DynCloseStatus> dynItems = new List<DynCloseStatus>();
        protected override void ClearList() => dynItems.Clear();
        /// <summary>
        /// Same wrapper pattern as DynItemStatuses, bound to X9Settings.AllCloseStatuses.
        /// </summary>
        protected override void AddToList(int id) {
            var item = GetItem(id);
            var s = new DynCloseStatus();
            s.Item = item;
            dynItems.Add(s);
        }
        IEnumerator<DynCloseStatus> IEnumerable<DynCloseStatus>.GetEnumerator() => ((IEnumerable<DynCloseStatus>)dynItems).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => ((IEnumerable<DynCloseStatus>)dynItems).GetEnumerator();
    }
    public class DynCloseStatus : DynamicEnumItem {
        public DynCloseStatus() : base(X9Settings.AllCloseStatuses) { }
    }
    
    public class DynOverdrawnStatuses : DynamicEnum, IEnumerable<DynOverdrawnStatus> {
        List<DynOverdrawnStatus> dynItems = new List<DynOverdrawnStatus>();
        protected override void ClearList() => dynItems.Clear();
        /// <summary>
        /// Same wrapper pattern, bound to X9Settings.AllOverdrawnStatuses.
        /// </summary>
        protected override void AddToList(int id) {
            var item = GetItem(id);
            var s = new DynOverdrawnStatus();
            s.Item = item;
            dynItems.Add(s);
        }
        IEnumerator<DynOverdrawnStatus> IEnumerable<DynOverdrawnStatus>.GetEnumerator() => ((IEnumerable<DynOverdrawnStatus>)dynItems).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => ((IEnumerable<DynOverdrawnStatus>)dynItems).GetEnumerator();
    }
    public class DynOverdrawnStatus : DynamicEnumItem {
        public DynOverdrawnStatus() : base(X9Settings.AllOverdrawnStatuses) { }
    }

    public class DynReviewActions : DynamicEnum, IEnumerable<DynReviewAction> {
        List<DynReviewAction> dynItems = new List<DynReviewAction>();
        protected override void ClearList() => dynItems.Clear();
        /// <summary>
        /// Same wrapper pattern, bound to X9Settings.AllReviewActions.
        /// </summary>
        protected override void AddToList(int id) {
            var item = GetItem(id);
            var s = new DynReviewAction();
            s.Item = item;
            dynItems.Add(s);
        }
        IEnumerator<DynReviewAction> IEnumerable<DynReviewAction>.GetEnumerator() => ((IEnumerable<DynReviewAction>)dynItems).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => ((IEnumerable<DynReviewAction>)dynItems).GetEnumerator();
    }
    public class DynReviewAction : DynamicEnumItem {
        public DynReviewAction() : base(X9Settings.AllReviewActions) { }
    }
}
