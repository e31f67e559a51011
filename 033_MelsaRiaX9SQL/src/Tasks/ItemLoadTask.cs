/*
 * Task for loading one item, carrying SequenceNum, UserID and ItemID as extra attributes beside
 * the shared ones; missing values parse back as empty, -1 and -1, matching the constructor
 * defaults.
 */
using System;
using System.Xml.Linq;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Tasks
{
    public class ItemLoadTask : BaseTask
    {
        public const string TaskType_LoadItemTask = "LoadItem";
        private const string TaskAttribute_SequenceNum = "SequenceNum";
        private const string TaskAttribute_UserID = "UserID";
        private const string TaskAttribute_ItemID = "ItemID";

        public string SequenceNum { get; set; }
        public int UserID { get; set; }
        public Int64 ItemID { get; set; }

        public ItemLoadTask()
            : base()
        {
            SequenceNum = "";
            UserID = -1;
            ItemID = -1;
            ThisTaskType = TaskType_LoadItemTask;
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            // SequenceNum must not be null, since XAttribute throws on a null value.
            return new List<XAttribute>(){
                new XAttribute(TaskAttribute_SequenceNum, SequenceNum),
                new XAttribute(TaskAttribute_UserID, UserID),
                new XAttribute(TaskAttribute_ItemID, ItemID)};
        }
        protected override void OnSetValues(XElement x)
        {
            SequenceNum = GetStringValue(x, TaskAttribute_SequenceNum);
            // The -1 fallback matches the constructor default, so an absent UserID and an unset
            // one look the same.
            UserID = GetIntValue(x, TaskAttribute_UserID);
            ItemID = GetLongValue(x, TaskAttribute_ItemID);
        }
    }
}
