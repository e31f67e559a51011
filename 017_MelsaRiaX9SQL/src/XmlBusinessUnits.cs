/*
 * Parses the BusinessUnits XML held in the database into static maps of business units and queue
 * definitions. It also fills the shared RoutingRules and the status and action sets in X9Settings.
 * LoadFromDb runs its steps in a fixed order: queue definitions first, because every queue lookup
 * reads them; then the routing queues; then item statuses, review actions, close statuses and
 * overdrawn statuses; and only then each BusinessUnit element, whose sub-queue and action lists
 * are checked against those sets. The lookup methods read the static unit map and need it to
 * exist, which InitMinimal, LoadFromDb or the BusinessUnits getter ensure. SaveToDb validates a
 * file and stores its text, and SaveToDbMore stores category IDs taken from RoutingRules.
 */
using MelsaRia.Internal.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace MelsaRia.X9SQL
{
    internal class XmlBusinessUnits
    {
        /// <summary>
        /// Units keyed by ItemCategoryID. The map is static, so every instance shares it, and each
        /// load or save clears or replaces it.
        /// </summary>
        private static Dictionary<int, BusinessUnit> m_BusinessUnits;
        /// <summary>
        /// Queue definitions keyed by the text of each BusinessQueueDef element. LoadQueue and
        /// LoadBusinessQueueCategory build their queues only from these entries.
        /// </summary>
        private static Dictionary<string, BusinessQueue> m_BusinessQueueDefs;

        public static Dictionary<int, BusinessUnit>.ValueCollection BusinessUnits
        {
            get
            {
                // Creates an empty map on first read, so callers get an empty collection rather
                // than a failure before any load has run.
                if (m_BusinessUnits == null)
                {
                    m_BusinessUnits = new Dictionary<int, BusinessUnit>();
                }

                return m_BusinessUnits.Values;
            }
        }

        /// <summary>
        /// Shared routing queues. LoadFromDb fills them and SaveToDbMore reads category IDs from
        /// them, so this property must be set before that call.
        /// </summary>
        public static RoutingRules RoutingRules { get; set; }

        /// <summary>
        /// Returns the unit stored under id, or null when there is none. The map must already
        /// exist, created by InitMinimal, LoadFromDb or the BusinessUnits getter.
        /// </summary>
        public static BusinessUnit GetBusinessUnit(int id)
        {
            BusinessUnit businessUnit = null;

            if (m_BusinessUnits.ContainsKey(id))
            {
                businessUnit = m_BusinessUnits[id];
            }

            return businessUnit;
        }

        /// <summary>
        /// Scans the units in dictionary order and returns the first whose AccountType equals the
        /// argument by ordinal, case-sensitive string equality. Returns null when no unit matches.
        /// </summary>
        public static BusinessUnit GetBusinessUnitByAccountType(string accountType)
        {
            BusinessUnit businessUnit = null;

            foreach (KeyValuePair<int, BusinessUnit> item in m_BusinessUnits)
            {
                if (item.Value.AccountType == accountType)
                {
                    businessUnit = item.Value;
                    break;
                }
            }

            return businessUnit;
        }

        /// <summary>
        /// Uses the same scan as GetBusinessUnitByAccountType but reports only whether a match
        /// exists. Returns false when the map is empty.
        /// </summary>
        public static bool IsValidAccountType(string accountType)
        {
            bool isValid = false;

            foreach (KeyValuePair<int, BusinessUnit> item in m_BusinessUnits)
            {
                if (item.Value.AccountType == accountType)
                {
                    isValid = true;
                    break;
                }
            }

            return isValid;
        }


        /// <summary>
        /// Creates the empty unit map and RoutingRules without reading any XML, and leaves existing
        /// values untouched.
        /// </summary>
        internal void InitMinimal()
        {
            if (m_BusinessUnits == null)
            {
                m_BusinessUnits = new Dictionary<int, BusinessUnit>();
            }

            if (RoutingRules == null)
            {
                RoutingRules = new RoutingRules();
            }
        }

        internal void LoadFromDb(string businessUnits)
        {
            // Context for error and warning messages. It holds a leading slice of the current
            // BusinessUnit element's XML, and stays empty until the first unit is reached.
            string itemCategoryID = "";

            try
            {
                if (m_BusinessUnits == null)
                {
                    m_BusinessUnits = new Dictionary<int, BusinessUnit>();
                }

                // Clears the map rather than replacing it, so a ValueCollection returned earlier
                // by BusinessUnits stays a live view of this map and shows the reloaded units.
                m_BusinessUnits.Clear();

                XDocument doc = new XDocument();
                doc = XDocument.Parse(businessUnits);
                var eBusinessUnits = doc.Element("BusinessUnits");

                // Must run before any queue lookup below, because LoadBusinessQueueCategory and
                // LoadQueue only resolve names present in these definitions.
                LoadBusinessQueueDefs(eBusinessUnits, "BusinessQueueDef");

                if (RoutingRules == null)
                {
                    RoutingRules = new RoutingRules();
                }

                // Each routing queue is named by an attribute on the root element. An unknown or
                // missing name logs a warning and yields an empty BusinessQueue instead of
                // stopping the load.
                RoutingRules.CompleteQueue = LoadBusinessQueueCategory(eBusinessUnits, "completeBusinessQueue");
                RoutingRules.UnmatchedQueue = LoadBusinessQueueCategory(eBusinessUnits, "unmatchedBusinessQueue");
                RoutingRules.MatchedOnlyQueue = LoadBusinessQueueCategory(eBusinessUnits, "matchedOnlyBusinessQueue");
                RoutingRules.WaitingQueue = LoadBusinessQueueCategory(eBusinessUnits, "waitingBusinessQueue");
                RoutingRules.RedepositOrReturnQueue = LoadBusinessQueueCategory(eBusinessUnits, "redepositBusinessQueue");

                // These six queues are read only when this setting is on; otherwise they keep
                // whatever RoutingRules already held. The last four fall back to a fixed queue
                // name when their attribute is absent or empty.
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                {
                    RoutingRules.SplitPaymentQueue = LoadBusinessQueueCategory(eBusinessUnits, "splitPaymentBusinessQueue");
                    RoutingRules.SecurityQueue = LoadBusinessQueueCategory(eBusinessUnits, "securityBusinessQueue");
                    RoutingRules.BusinessDefaultQueue = LoadBusinessQueueCategory(eBusinessUnits, "businessDefaultBusinessQueue", "BusinessDefault");
                    RoutingRules.OverdrawnAccountsQueue = LoadBusinessQueueCategory(eBusinessUnits, "overdrawnAccountsBusinessQueue", "OverdrawnAccounts");
                    RoutingRules.LoanCollectionQueue = LoadBusinessQueueCategory(eBusinessUnits, "loanCollectionBusinessQueue", "LoanCollection");
                    RoutingRules.ConsumerLoansQueue = LoadBusinessQueueCategory(eBusinessUnits, "consumerLoansBusinessQueue", "ConsumerLoans");
                }

                // The status and action sets must be filled here, before SetSubQueue and the
                // per-unit LoadDefList calls, because both resolve names against them.
                LoadItemStatuses(X9Settings.AllItemStatuses, eBusinessUnits, "SubQueueDef");
                LoadReviewActions(X9Settings.AllReviewActions, eBusinessUnits, "ActionDef");
                LoadCloseStatuses(X9Settings.AllCloseStatuses, eBusinessUnits, "CloseStatusDef");
                LoadOverdrawnStatuses(X9Settings.AllOverdrawnStatuses, eBusinessUnits, "OverdrawnStatusDef");

                // Throws when the attribute is missing or names no loaded item status, which
                // aborts the whole load.
                RoutingRules.MatchedOnlySubQueue = (EItemStatus)SetSubQueue(eBusinessUnits, "matchedOnlySubQueue");

                foreach (XElement code in eBusinessUnits.Descendants("BusinessUnit").Select(code => code))
                {
                    // Used only in messages, since the unit's ItemCategoryID is not known until
                    // its fields have been read.
                    itemCategoryID = code.ToString().Left(100);

                    BusinessUnit business = new BusinessUnit();

                    // Required fields
                    business.BusinessQueue = LoadBusinessQueueCategory(code, "businessQueue");

                    // Optional fields
                    business.RouteToThisUsingAccount = code.AttributeAsBool("routeToThisUsingAccount", false);
                    business.AllowEditing = code.AttributeAsBool("allowEditing", false);
                    business.AllowMicrEditing = code.AttributeAsBool("allowMicrEditing", false);
                    business.AllowAccountEditing = code.AttributeAsBool("allowAccountEditing", false);
                    // Absent attributes take these defaults: one return, zero for every amount
                    // threshold, and zero days.
                    business.TimesReturned = code.AttributeAsInt("timesReturned", 1);
                    business.AmountRedepositThreshold = code.AttributeAsDecimal("amountRedepositThreshold", 0m);
                    business.AmountSecurityThreshold = code.AttributeAsDecimal("amountSecurityThreshold", 0m);
                    business.AmountSecurityNonNsfThreshold = code.AttributeAsDecimal("amountSecurityNonNsfThreshold", 0m);
                    business.AmountLateReturnThreshold = code.AttributeAsDecimal("amountLateReturnThreshold", 0m);
                    business.DaysLateReturnThreshold = code.AttributeAsInt("daysLateReturnThreshold", 0);
                    business.AccountType = code.AttributeAsString("accountType");
                    business.UserGroup = code.AttributeAsString("userGroup");
                    business.SuperUserGroup = code.AttributeAsString("superUserGroup");
                    business.GeneralLedgerAccount = code.AttributeAsString("generalLedgerAccount");
                    business.CostCenter = code.AttributeAsString("costCenter");
                    business.SummaryEmailTime = code.AttributeAsDateTime("SummaryEmails", "time");
                    business.AutoPay = code.AttributeAsBool("autoPay", false);

                    // Only the exact text ReturnsResearch selects that page. Any other value,
                    // including a missing attribute, gives UnmatchedReturns.
                    switch (code.AttributeAsString("defaultDetailPage"))
                    {
                        case "ReturnsResearch":
                            business.DefaultDetailPage = DetailPage.ReturnsResearch;
                            break;
                        default:
                            business.DefaultDetailPage = DetailPage.UnmatchedReturns;
                            break;
                    }

                    // The unit's own queue is appended after the named Queue elements, so Queues
                    // always contains it even when no Queue element names it.
                    LoadQueue(business.Queues, code, "Queue");
                    business.Queues.Add(business.BusinessQueue);
                    LoadQueue(business.ReassignQueues, code, "ReassignQueue");

                    // A name is kept only if it exists in the matching X9Settings set loaded
                    // above; unknown names are dropped without any message.
                    LoadDefList(business.SubQueues, X9Settings.AllItemStatuses, code, "SubQueue");
                    LoadDefList(business.ReviewActions, X9Settings.AllReviewActions, code, "Action");
                    LoadDefList(business.CloseStatuses, X9Settings.AllCloseStatuses, code, "CloseStatus");
                    LoadDefList(business.OverdrawnStatuses, X9Settings.AllOverdrawnStatuses, code, "OverdrawnStatus");

                    LoadAccountRanges(business.AccountProductCodes, code, "AccountProductCode");

                    // LoadList picks its overload from the element type of each list. The char
                    // overload keeps only one-character values, while the string overload keeps
                    // every value.
                    LoadList(business.ReturnCodes, code, "ReturnCode");
                    LoadList(business.AutoDepositReturnCodes, code, "AutoDepositReturnCode");
                    LoadList(business.AutoAdjustReturnCodes, code, "AutoAdjustReturnCode");
                    LoadList(business.SecurityExceptionReturnCodes, code, "SecurityExceptionReturnCode");
                    LoadList(business.SummaryEmails, code, "SummaryEmail");
                    LoadList(business.AlertEmails, code, "AlertEmail");

                    // A second unit with the same ItemCategoryID is logged and skipped, so the
                    // first one in document order is the one kept.
                    if (m_BusinessUnits.ContainsKey(business.ItemCategoryID))
                    {
                        DBLogger log = new DBLogger();
                        log.LogWarningMessage($"BusinessUnits.xml contains a duplicate category. ItemCategoryID:{business.ItemCategoryID} Context:{itemCategoryID}");
                    }
                    else
                    {
                        m_BusinessUnits.Add(business.ItemCategoryID, business);
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure, including those thrown inside the helpers, is rethrown as a
                // single Exception carrying the inner message and the context slice.
                throw new Exception($"Unable to load BusinessUnits.{ex.Message} Context:{itemCategoryID}");
            }
        }

        /// <summary>
        /// Refills queues from every descendant element with the given name, nested ones included.
        /// Names that have no queue definition are skipped.
        /// </summary>
        private static void LoadQueue(List<BusinessQueue> queues, XElement eMain, string attribute)
        {
            queues.Clear();

            var namedQueues = eMain.Descendants(attribute).Select(code => code);

            string val = "";
            foreach (XElement queue in namedQueues)
            {
                val = queue.Value;
                if (val != null && m_BusinessQueueDefs.ContainsKey(val))
                {
                    // Starts from the named definition, then lets attributes on this element
                    // override it. Absent attributes keep the definition's Adjust, ShowOnReport
                    // and CompletedText, while the group flags take fixed defaults: true for the
                    // first three and false for the last three.
                    BusinessQueue bqueue = new BusinessQueue(m_BusinessQueueDefs[val]);

                    bqueue.Adjust = X9Common.GetAttributeAsAdjust(queue, bqueue.Adjust);
                    bqueue.ShowOnReport = queue.AttributeAsBool("showOnReport", bqueue.ShowOnReport);
                    bqueue.CompletedText = queue.AttributeAsString("completedText", bqueue.CompletedText);
                    bqueue.AllowBusinessUserGroup = queue.AttributeAsBool("allowBusinessUserGroup", true);
                    bqueue.AllowBusinessSuperUserGroup = queue.AttributeAsBool("allowBusinessSuperUserGroup", true);
                    bqueue.AllowSystemSuperUserGroup = queue.AttributeAsBool("allowSystemSuperUserGroup", true);
                    bqueue.AllowSystemAdminUserGroup = queue.AttributeAsBool("allowSystemAdminUserGroup", false);
                    bqueue.AllowSavingsAndCheckingUserGroup = queue.AttributeAsBool("allowSavingsAndCheckingUserGroup", false);
                    bqueue.AllowSavingsAndCheckingSuperUserGroup = queue.AttributeAsBool("allowSavingsAndCheckingSuperUserGroup", false);

                    queues.Add(bqueue);
                }
            }
        }

        /// <summary>
        /// Example: with no businessDefaultBusinessQueue attribute and defaultQueue set to
        /// BusinessDefault, the method returns the definition named BusinessDefault if one exists.
        /// Otherwise it logs a warning.
        /// </summary>
        private static BusinessQueue LoadBusinessQueueCategory(XElement eMain, string attribute, string defaultQueue = null)
        {
            string val = eMain.AttributeAsString(attribute);
            if (string.IsNullOrEmpty(val) && !string.IsNullOrEmpty(defaultQueue))
            {
                val = defaultQueue;
            }

            // A null or undefined name returns an empty BusinessQueue with default fields, so
            // loading continues.
            if (val == null || !m_BusinessQueueDefs.ContainsKey(val))
            {
                DBLogger log = new DBLogger();
                log.LogWarningMessage(val + " not defined for " + attribute);
                return new BusinessQueue();
            }

            return new BusinessQueue(m_BusinessQueueDefs[val]);
        }

        /// <summary>
        /// Resolves the attribute's text to its item status ID. The starting -1 is never returned,
        /// because the else branch throws.
        /// </summary>
        private static int SetSubQueue(XElement eMain, string name)
        {
            int id = -1;

            string val = eMain.AttributeAsString(name);
            if (val != null && X9Settings.AllItemStatuses.Contains(val))
            {
                id = (int)X9Settings.AllItemStatuses.GetId(val);
            }
            else
            {
                throw new Exception($"Unable to read {name} in {eMain}");
            }

            return id;
        }

        /// <summary>
        /// Fills a DynamicEnum from elements that carry an integer id attribute. Elements without
        /// an id are skipped, and a failure message reports the last id read.
        /// </summary>
        private static void LoadDefs(DynamicEnum allDefs, XElement eMain, string descendants)
        {
            allDefs.Clear();
            int? id = null;
            string text = "";

            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    id = code.AttributeAsInt("id");
                    code.AttributeAsString("completedText", text);

                    if (id != null)
                    {
                        allDefs.Add((int)id, code.Value, text, code);
                    }
                }
            }
            catch (Exception ex)
            {
                if (id == null)
                {
                    throw new Exception($"Unable to load {descendants}. Id is null. {ex.Message}");

                }
                else
                {
                    throw new Exception($"Unable to load {descendants}. Id {id}. {ex.Message}");
                }
            }
        }

        /// <summary>
        /// Clears and refills the item status set. Each element's text must be a key of
        /// Defs.m_xmlToSubQueue, which supplies the numeric ID, and the text attribute supplies the
        /// display text. An unknown name aborts the load with a message naming that value.
        /// </summary>
        private static void LoadItemStatuses(DynItemStatuses allDefs, XElement eMain, string descendants)
        {
            allDefs.Clear();
            string text = "";
            string value = "";
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    text = code.AttributeAsString("text");
                    value = code.Value;
                    EItemStatus id;
                    if (Defs.m_xmlToSubQueue.ContainsKey(value))
                    {
                        id = Defs.m_xmlToSubQueue[value];
                    }
                    else
                    {
                        throw new Exception(code.Value + " not a recognized item status");
                    }

                   allDefs.Add((int)id, code.Value, text);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unable to load {value ?? "na"} for {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Works like LoadItemStatuses, except that each review action also records the sub-queues
        /// it applies to.
        /// </summary>
        private static void LoadReviewActions(DynReviewActions allDefs, XElement eMain, string descendants)
        {
            allDefs.Clear();
            string text = "";
            string value = "";
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    text = code.AttributeAsString("text");
                    value = code.Value;
                    EReviewAction id;
                    if (Defs.m_xmlToReviewAction.ContainsKey(value))
                    {
                        id = Defs.m_xmlToReviewAction[value];
                    }
                    else
                    {
                        throw new Exception(code.Value + " not a recognized review action");
                    }
                    var item = new DynamicEnum.Item((int)id, code.Value, text, code);

                    // For every sub-queue key K, the attribute forK decides whether the action
                    // applies to that sub-queue. An absent attribute counts as true, so an action
                    // with no for attributes applies to all sub-queues.
                    foreach (var pair in Defs.m_xmlToSubQueue)
                    {
                        string name = "for" + pair.Key;
                        bool Valid = code.AttributeAsBool(name, true);
                        if (Valid)
                        {
                            item.SubQueues.Add(pair.Value);
                        }
                    }
                    allDefs.Add(item);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unable to load {value ?? "na"} for {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Clears and refills the close status set using Defs.m_xmlToCloseStatus to resolve names.
        /// An unknown name aborts the load.
        /// </summary>
        private static void LoadCloseStatuses(DynCloseStatuses allDefs, XElement eMain, string descendants)
        {
            allDefs.Clear();
            string text = "";
            string value = "";
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    text = code.AttributeAsString("text");
                    value = code.Value;
                    ECloseStatus id;
                    if (Defs.m_xmlToCloseStatus.ContainsKey(value))
                    {
                        id = Defs.m_xmlToCloseStatus[value];
                    }
                    else
                    {
                        throw new Exception(code.Value + " not a recognized close status");
                    }
                    allDefs.Add((int)id, code.Value, text, code);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unable to load {value ?? "na"} for {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Only the texts NotOverdrawn and Overdrawn are accepted. Any other text throws and is
        /// rethrown with a message naming that value.
        /// </summary>
        private static void LoadOverdrawnStatuses(DynOverdrawnStatuses allDefs, XElement eMain, string descendants)
        {
            allDefs.Clear();
            string text = "";
            string value = "";
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    text = code.AttributeAsString("text");
                    value = code.Value;
                    EOverdrawnStatus id;
                    switch (code.Value)
                    {
                        case "NotOverdrawn":
                            id = EOverdrawnStatus.NotOverdrawn;
                            break;
                        case "Overdrawn":
                            id = EOverdrawnStatus.Overdrawn;
                            break;
                        default:
                            throw new Exception(code.Value + " not a recognized overdrawn status");
                    }
                    allDefs.Add((int)id, code.Value, text);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unable to load {value ?? "na"} for {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Both the from and to attributes are required. A missing one makes the nullable-to-int
        /// cast throw InvalidOperationException, which is rewrapped with a message.
        /// </summary>
        private static void LoadAccountRanges(List<AccountProductDef> accountRanges, XElement eMain, string descendants)
        {
            accountRanges.Clear();

            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    AccountProductDef def = new AccountProductDef();
                    def.From = (int)code.AttributeAsInt("from");
                    def.To = (int)code.AttributeAsInt("to");

                    accountRanges.Add(def);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unable to load AccountRanges. {ex.Message}");
            }
        }

        /// <summary>
        /// Rebuilds the queue definitions, using each element's text as the name; the
        /// itemCategoryID attribute is required. A repeated name makes Dictionary.Add throw, so
        /// duplicates abort the load.
        /// </summary>
        private static void LoadBusinessQueueDefs(XElement eMain, string descendants)
        {
            if (m_BusinessQueueDefs == null)
            {
                m_BusinessQueueDefs = new Dictionary<string, BusinessQueue>();
            }

            m_BusinessQueueDefs.Clear();

            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    var queue = new BusinessQueue();
                    queue.Name = code.Value;
                    queue.ItemCategoryID = (int)code.AttributeAsInt("itemCategoryID");

                    m_BusinessQueueDefs.Add(queue.Name, queue);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Unable to load BusinessQueueDefs. {ex.Message}");
            }
        }

        /// <summary>
        /// Adds to subset, without clearing it, each element whose text names an item in masterset.
        /// The display text comes from masterset, falling back to the element text when that is
        /// empty, and the master item is passed along.
        /// </summary>
        private static void LoadDefList(DynamicEnum subset, DynamicEnum masterset, XElement eMain, string descendants)
        {
            string text = "";
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    int? id = masterset.GetId(code.Value);
                    text = code.AttributeAsString("text");
                    if (id != null)
                    {
                        text = masterset.GetText((int)id);
                        if (string.IsNullOrEmpty(text))
                        {
                            text = code.Value;
                        }

                        subset.Add((int)id, code.Value, text, code, masterset.GetItem((int)id));
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Error loading '{text ?? ""}' to {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Appends each matching descendant's text, including empty strings, without clearing the
        /// list first.
        /// </summary>
        private static void LoadList(List<string> list, XElement eMain, string descendants)
        {
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    list.Add(code.Value);
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Error loading {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Example: a value of R is added as the character R, while R01 or an empty value is
        /// skipped.
        /// </summary>
        private static void LoadList(List<char> list, XElement eMain, string descendants)
        {
            try
            {
                var codes = eMain.Descendants(descendants).Select(code => code);
                foreach (var code in codes)
                {
                    if (code.Value.Length == 1)
                    {
                        list.Add(code.Value[0]);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Error loading {descendants}. {ex.Message}");
            }
        }

        /// <summary>
        /// Validates the file against its schema, then stores the XML text in the database. It then
        /// empties the static map, so BusinessUnits reads empty until the next LoadFromDb.
        /// </summary>
        public static void SaveToDb(string value)
        {
            try
            {
                // LoadFile throws when the schema or XML file is missing or fails validation, so
                // nothing is stored in that case.
                XDocument doc = XmlCommon.LoadFile(value, "BusinessUnits");

                DBLogger log = new DBLogger();
                SqlOptions options = new SqlOptions(X9Settings.ConnectionString, log);
                VersionAndSettings version = new VersionAndSettings();
                version.BusinessUnits = doc.ToString();
                DbVersion.UpdateBusinessUnits(options, version);
                m_BusinessUnits = new Dictionary<int, BusinessUnit>();
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to load item categories from file. " + ex.Message);
            }
        }

        /// <summary>
        /// Stores the complete and redeposit category IDs from RoutingRules, paired with the fixed
        /// statuses CompleteLoaded and RedepositLoaded. RoutingRules must already be set, by
        /// InitMinimal or LoadFromDb.
        /// </summary>
        public void SaveToDbMore()
        {
            try
            {
                DBLogger log = new DBLogger();
                SqlOptions options = new SqlOptions(X9Settings.ConnectionString, log);
                VersionAndSettings version = new VersionAndSettings();
                version.CompleteItemCategoryID = RoutingRules.CompleteItemCategoryID;
                version.CompletedItemStatus = (int)EItemStatus.CompleteLoaded;
                version.RedepositOrReturnItemCategoryID = RoutingRules.RedepositOrReturnItemCategoryID;
                version.RedepositItemStatus = (int)EItemStatus.RedepositLoaded;

                DbVersion.UpdateBusinessUnits(options, version);
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to set category settings. " + ex.Message);
            }
        }
    }
}
