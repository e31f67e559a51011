/*
 * Pre-load task with one extra flag, ForRecovery, written as 'True' or 'False' and read back as
 * false when absent or unparsable.
 */
using System.Xml.Linq;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Tasks
{
    public class PreFileLoadTask : BaseTask
    {
        public const string TaskType_PreLoadFileTask = "PreLoadFile";

        private const string TaskAttribute_ForRecovery = "ForRecovery";

        public bool ForRecovery { get; set; }


        public PreFileLoadTask()
            : base()
        {
            ForRecovery = false;
            ThisTaskType = TaskType_PreLoadFileTask;
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>(){
                new XAttribute(TaskAttribute_ForRecovery, ForRecovery.ToString())};
        }
        protected override void OnSetValues(XElement x)
        {
            // Same false default as the constructor, so an unset task round-trips unchanged.
            ForRecovery = GetBoolValue(x, TaskAttribute_ForRecovery);
        }
    }
}
