/*
 * Retry task carrying five flags. Each is written as 'True' or 'False' on the shared Task element
 * and read back with GetBoolValue, so any missing flag is false, the same as the constructor
 * default. Property and attribute names do not all match: RetryMemberAdjustFailures is stored
 * under RetryMemberFailures, so anything else reading the XML must use the attribute name.
 */
using System.Xml.Linq;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Tasks
{
    public class RetryItemsTask : BaseTask
    {
        public const string TaskType_RetryItems = "RetryItemsTask";

        private const string TaskAttribute_RematchUnmatchedItems = "RematchUnmatchedItems";        // bool
        /// <summary>
        /// This key backs the RetryMemberAdjustFailures property. Renaming the constant changes the
        /// XML key, and elements written with the old key would then read back false.
        /// </summary>
        private const string TaskAttribute_RetryMemberFailures = "RetryMemberFailures";        // bool
        private const string TaskAttribute_RetryPostingNoteFailures = "RetryPostingNoteFailures";  // bool
        private const string TaskAttribute_RetryHoldFailures = "RetryHoldFailures";        // bool
        private const string TaskAttribute_MoveItemToException = "MoveItemToException";    // bool

        public bool RematchUnmatchedItems { get; set; }
        public bool RetryMemberAdjustFailures { get; set; }
        public bool RetryPostingNoteFailures { get; set; }
        public bool RetryHoldFailures { get; set; }
        public bool MoveItemToException { get; set; }

        public RetryItemsTask()
            : base()
        {
            ThisTaskType = TaskType_RetryItems;
            RematchUnmatchedItems = false;
            RetryMemberAdjustFailures = false;
            RetryPostingNoteFailures = false;
            RetryHoldFailures = false;
            MoveItemToException = false;
        }

        /// <summary>
        /// The order of this list sets the order of these attributes after the common ones in
        /// XmlTask.
        /// </summary>
        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>(){
                                        new XAttribute(TaskAttribute_RematchUnmatchedItems, RematchUnmatchedItems.ToString()),
                                        new XAttribute(TaskAttribute_RetryMemberFailures, RetryMemberAdjustFailures.ToString()),
                                        new XAttribute(TaskAttribute_RetryPostingNoteFailures, RetryPostingNoteFailures.ToString()),
                                        new XAttribute(TaskAttribute_RetryHoldFailures, RetryHoldFailures.ToString()),
                                        new XAttribute(TaskAttribute_MoveItemToException, MoveItemToException.ToString())
                                        };
        }
        protected override void OnSetValues(XElement x)
        {
            // Each flag falls back to false on its own, so one bad value does not affect the
            // others.
            RematchUnmatchedItems = GetBoolValue(x, TaskAttribute_RematchUnmatchedItems);
            RetryMemberAdjustFailures = GetBoolValue(x, TaskAttribute_RetryMemberFailures);
            RetryPostingNoteFailures = GetBoolValue(x, TaskAttribute_RetryPostingNoteFailures);
            RetryHoldFailures = GetBoolValue(x, TaskAttribute_RetryHoldFailures);
            MoveItemToException = GetBoolValue(x, TaskAttribute_MoveItemToException);
        }
    }
}
