/*
 * Daily purge task that does not derive from BaseTask: it builds and reads its own Task element,
 * holding just a TaskType and one xxx attribute.
 */
using System;
using System.Xml.Linq;


namespace MelsaRia.X9SQL.Tasks
{
    public class PurgeTask
    {
        public const string TaskType_DailyPurge = "DailyPurge";


        const string TaskAttribute_xxx = "xxx";

        public Int64 xxx { get; set; }

        public PurgeTask()
        {
            xxx = -1;
        }
        public XElement Task
        {
            get
            {
                return new XElement("Task",
                        new XAttribute("TaskType", TaskType_DailyPurge),
                        new XAttribute(TaskAttribute_xxx, xxx.ToString()));
            }
            set
            {
                XElement x = value;
                // Unlike BaseTask parsing, a missing xxx attribute or a null element throws here
                // instead of falling back.
                this.xxx = Convert.ToInt32(x.Attribute(TaskAttribute_xxx).Value);
            }
        }

        /// <summary>
        /// Static, so a raw element can be checked before any PurgeTask is built.
        /// </summary>
        public static bool IsThisTask(XElement _xTask)
        {
            return (X9TaskQueue.GetTaskType(_xTask) == TaskType_DailyPurge);
        }
    }
}
