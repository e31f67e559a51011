/*
 * Report task that adds one flag, IncludeLetterGenReport, to the shared Task element; the flag is
 * written as bool text and reads back as false when missing.
 */
using System.Xml.Linq;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Tasks
{
    public class ReportTask : BaseTask
    {
        public const string TaskType_GenerateReportFiles = "GenerateReports";

        private const string TaskAttribute_IncludeLetterGenReport   = "IncludeLetterGenReport";        // bool


        public bool  IncludeLetterGenReport { get; set; }

        public ReportTask()
            : base()
        {
            ThisTaskType = TaskType_GenerateReportFiles;
            IncludeLetterGenReport = false;
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>(){
                                        new XAttribute(TaskAttribute_IncludeLetterGenReport, IncludeLetterGenReport.ToString())
                                    };
        }
        protected override void OnSetValues(XElement x)
        {
            // Missing or unparsable text gives false, the same as the constructor default.
            IncludeLetterGenReport = GetBoolValue(x, TaskAttribute_IncludeLetterGenReport);
        }
    }
}
