/*
 * A validation task stored through BaseTask, with a TIFF pick list and a validation mode as extra
 * attributes; the mode defaults to Tiff.
 */
using System.Collections.Generic;
using System.Xml.Linq;

namespace MelsaRia.X9SQL.Tasks
{
    public class ValidationTask : BaseTask
    {
        public const string TaskType_ValidationTask = "Validation";

        private const string TaskAttribute_TiffPickList = "TiffPickList";
        private const string TaskAttribute_Mode = "Mode";

        public string TiffPickList { get; set; }
        public EValidationMode Mode { get; set; }

        public ValidationTask()
        {
            TiffPickList = "";
            ThisTaskType = TaskType_ValidationTask;
            Mode = EValidationMode.Tiff;
        }

        /// <summary>
        /// Mode goes out as its integer value and comes back through GetIntValue and a cast.
        /// TiffPickList is written as it is, so it must not be null when this runs.
        /// </summary>
        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>
            {
                new XAttribute(TaskAttribute_TiffPickList, TiffPickList),
                new XAttribute(TaskAttribute_Mode, ((int)Mode).ToString())
            };
        }

        protected override void OnSetValues(XElement x)
        {
            TiffPickList = GetStringValue(x, TaskAttribute_TiffPickList);
            Mode = (EValidationMode)GetIntValue(x, TaskAttribute_Mode);
        }
    }
}
