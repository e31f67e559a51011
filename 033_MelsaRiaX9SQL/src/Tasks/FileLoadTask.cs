/*
 * A file load task stored through BaseTask, whose only extra attribute is the pick list text.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace MelsaRia.X9SQL.Tasks
{
    public class FileLoadTask : BaseTask
    {
        public const string TaskType_LoadFileTask = "LoadFile";

        private const string TaskAttribute_PickList = "PickList";
        
        public string PickList { get; set; }
        
        public FileLoadTask()
        {
            // Starts empty rather than null, because an XAttribute cannot be built with a null
            // value.
            PickList = "";
            ThisTaskType = TaskType_LoadFileTask;
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>
            {
                new XAttribute(TaskAttribute_PickList, PickList)
            };
        }
        protected override void OnSetValues(XElement x)
        {
            PickList = GetStringValue(x, TaskAttribute_PickList);
        }
    }
}
