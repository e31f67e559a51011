/*
 * Task for producing a return ICL file, adding an IclFormat string attribute; ToString reports the
 * format together with DaysAgo.
 */
using System;
using System.Xml.Linq;
using System.Collections.Generic;

namespace MelsaRia.X9SQL.Tasks
{
    public class ReturnTask : BaseTask
    {
        public const string TaskType_GenerateReturnICLFile = "GenerateReturnICLFile";

        private const string TaskAttribute_IclFormat = "IclFormat";
        public string IclFormat { get; set; }

        public ReturnTask()
            : base()
        {
            ThisTaskType = TaskType_GenerateReturnICLFile;
            // Empty rather than null, since XAttribute throws on a null value when XmlTask is
            // read.
            IclFormat = "";
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>(){
                                        new XAttribute(TaskAttribute_IclFormat, IclFormat)
                                    };
        }
        protected override void OnSetValues(XElement x)
        {
            // A missing attribute gives an empty string, matching the constructor default.
            IclFormat = GetStringValue(x, TaskAttribute_IclFormat);
        }

        public override string ToString()
        {
            // e.g. IclFormat 'X' and DaysAgo 3 give 'ReturnTask IclFormat:X DaysAgo:3'.
            return String.Format("ReturnTask IclFormat:{0} DaysAgo:{1}", IclFormat, DaysAgo);
        }
    }
}
