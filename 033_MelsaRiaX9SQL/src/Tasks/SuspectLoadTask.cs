/*
 * A suspect load task stored through BaseTask. It carries two pick lists, a validation mode, a
 * retry count and a count of loaded items as extra attributes. OnGetExtraAttributes writes them,
 * and OnSetValues reads the same five names back.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace MelsaRia.X9SQL.Tasks
{
    public class SuspectLoadTask : BaseTask
    {
        public const string TaskType_SuspectLoadTask = "SuspectLoad";

        private const string TaskAttribute_PickList = "PickList";
        private const string TaskAttribute_PickListFirstPass = "PickListFirstPass";
        private const string TaskAttribute_Mode = "Mode";
        private const string TaskAttribute_RetryCount = "RetryCount";
        private const string TaskAttribute_ItemsLoaded = "ItemsLoaded";

        public string PickList { get; set; }
        public string PickListFirstPass { get; set; }
        public EValidationMode Mode { get; set; }
        public int RetryCount { get; set; }
        public int ItemsLoaded { get; set; }

        public SuspectLoadTask()
        {
            PickList = "";
            PickListFirstPass = "";
            RetryCount = 0;
            ItemsLoaded = 0;
            // The default mode is MicrAndIqa, whereas ValidationTask starts at Tiff.
            Mode = EValidationMode.MicrAndIqa;
            ThisTaskType = TaskType_SuspectLoadTask;
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            List<XAttribute> xa = new List<XAttribute>();

            // Null pick lists become empty strings first, because the XAttribute constructor
            // rejects a null value. The properties themselves are changed, not just the text that
            // is written.
            if (PickList == null)
                PickList = "";

            if (PickListFirstPass == null)
                PickListFirstPass = "";

            // Mode is written as its integer value and cast back in OnSetValues, so renumbering
            // the EValidationMode members changes how stored tasks are read.
            xa.Add(new XAttribute(TaskAttribute_Mode, ((int)Mode).ToString()));
            xa.Add(new XAttribute(TaskAttribute_RetryCount, RetryCount.ToString()));
            xa.Add(new XAttribute(TaskAttribute_ItemsLoaded, ItemsLoaded.ToString()));
            xa.Add(new XAttribute(TaskAttribute_PickList, PickList));
            xa.Add(new XAttribute(TaskAttribute_PickListFirstPass, PickListFirstPass));

            return xa;
        }

        protected override void OnSetValues(XElement x)
        {
            Mode = (EValidationMode)GetIntValue(x, TaskAttribute_Mode);
            RetryCount = GetIntValue(x, TaskAttribute_RetryCount);
            ItemsLoaded = GetIntValue(x, TaskAttribute_ItemsLoaded);
            PickList = GetStringValue(x, TaskAttribute_PickList);
            PickListFirstPass = GetStringValue(x, TaskAttribute_PickListFirstPass);
        }

    }
}
