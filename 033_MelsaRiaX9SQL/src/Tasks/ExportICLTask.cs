/*
 * Describes a generate-ICL-file task as an XML Task element and reads one back. Getting Task
 * builds a fresh element from the current values, and setting it overwrites all four values from
 * the given element. IsThisTask checks an element's type so that it can be told apart before it is
 * read.
 */
using System;
using System.Xml.Linq;

namespace MelsaRia.X9SQL.Tasks
{
    public class ExportICLTask
    {
        public const string TaskType_GenerateICLFile = "GenerateICLFile";

        private const string TaskAttribute_FileID = "FileID";
        private const string TaskAttribute_RemoveDuplicateItems = "RemoveDuplicateItems";
        private const string TaskAttribute_RemoveReturnedItems = "RemoveReturnedItems";
        private const string TaskAttribute_RemoveMarkedForReturnItems = "RemoveMarkedForReturnItems";

        public long FileID { get; set; }
        public bool RemoveDuplicateItems { get; set; }
        public bool RemoveReturnedItems { get; set; }
        public bool RemoveMarkedForReturnItems { get; set; }

        public ExportICLTask()
        {
            FileID = -1;
            RemoveDuplicateItems = false;
            RemoveReturnedItems = false;
            RemoveMarkedForReturnItems = false;
        }
        public XElement Task
        {
            get
            {
                // The flags are written with bool.ToString, which gives True or False.
                // Convert.ToBoolean reads these back regardless of case.
                return new XElement("Task",
                    new XAttribute("TaskType", TaskType_GenerateICLFile),
                    new XAttribute(TaskAttribute_FileID, FileID.ToString()),
                    new XAttribute(TaskAttribute_RemoveDuplicateItems, RemoveDuplicateItems.ToString()),
                    new XAttribute(TaskAttribute_RemoveReturnedItems, RemoveReturnedItems.ToString()),
                    new XAttribute(TaskAttribute_RemoveMarkedForReturnItems, RemoveMarkedForReturnItems.ToString())
                );
            }
            set
            {
                XElement x = value;
                // FileID is a long and is parsed with Convert.ToInt64 to match. A
                // missing attribute throws NullReferenceException.
                FileID = Convert.ToInt64(x.Attribute(TaskAttribute_FileID).Value);
                // Each flag attribute is also required. A value other than true or false, in any
                // case, throws FormatException.
                RemoveDuplicateItems = Convert.ToBoolean(x.Attribute(TaskAttribute_RemoveDuplicateItems).Value);
                RemoveReturnedItems = Convert.ToBoolean(x.Attribute(TaskAttribute_RemoveReturnedItems).Value);
                RemoveMarkedForReturnItems = Convert.ToBoolean(x.Attribute(TaskAttribute_RemoveMarkedForReturnItems).Value);
            }
        }
        public static bool IsThisTask(XElement _xTask)
        {
            // Compares the type read by X9TaskQueue.GetTaskType with GenerateICLFile, exactly and
            // case-sensitively.
            return X9TaskQueue.GetTaskType(_xTask) == TaskType_GenerateICLFile;
        }
    }
}
