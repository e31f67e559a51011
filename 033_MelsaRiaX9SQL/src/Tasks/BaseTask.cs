/*
 * Shared base for queued tasks that round-trip through one XML Task element. Reading XmlTask
 * builds a fresh element from TaskType, the five common attributes and whatever
 * OnGetExtraAttributes returns. Assigning it keeps the element, parses the common attributes back
 * into properties, then calls OnSetValues so a subclass reads its own. The static Get*Value
 * helpers turn a missing attribute, or any exception while converting, into a fallback value
 * instead of an exception. TaskType and IsThisTask read the stored element, not ThisTaskType.
 */
using System;
using System.Xml.Linq;
using System.Collections.Generic;
using MelsaRia.Internal.Extensions;


/* This code was created to leverage XLinq to do everything related to this type of task.
 * 
 * There are attributes that are 'generic', but each type of task 
 * has 'extra attributes' that are optionally specified at creation.
 */
namespace MelsaRia.X9SQL.Tasks
{
    public abstract class BaseTask
    {
        protected const string TaskAttribute_FileRef = "FileRef";
        protected const string TaskAttribute_FileID = "FileID";
        protected const string TaskAttribute_ChannelID = "ChannelID";
        protected const string TaskAttribute_FileName = "FileName";
        const string TaskAttribute_DaysAgo = "DaysAgo";

        private XElement XmlRaw { get; set; }
        protected virtual List<XAttribute> OnGetExtraAttributes() 
        {
            return new List<XAttribute>();
        }
        protected virtual void OnSetValues(XElement x) 
        {
            return;
        }
        public XElement XmlTask         
        { 
            get            
            {
                List<XAttribute> cols = OnGetExtraAttributes();

                // Attribute order is fixed: TaskType, FileRef, FileID, ChannelID, FileName,
                // DaysAgo, then the subclass extras. FileName must not be null here, since
                // XAttribute throws on a null value.
                return new XElement("Task", XTaskType, XFileRef, XFileID, XChannelID, XFileName, XCalendarDaysAgo, cols);
           }
            set
            {
                this.XmlRaw = value;

                // A null assignment clears the stored element, so IsEmpty becomes true and
                // TaskType returns null, but the properties keep their earlier values.
                if (XmlRaw == null) { return; }

                this.FileRef = GetFileRef(XmlRaw);
                this.ChannelID = GetChannelID(XmlRaw);
                this.FileName = GetFileName(XmlRaw);
                this.FileID = GetFileID(XmlRaw);
                this.DaysAgo = GeCalendartDaysAgo(XmlRaw);

                // Runs after the common fields are set, so an override may rely on them.
                OnSetValues(XmlRaw);
            } 
        }

        // common non-sql elements - filename, channelid, fileref, fileid
        public Int64 FileRef { get; set; }
        public Int64 FileID { get; set; }       
        public Int32 ChannelID { get; set; }
        public string FileName { get; set; }
        public int DaysAgo { get; set; }
        
        public string TaskType
        { 
            get 
            {
                // Reads the type from the stored element, so a task built in code and never given
                // an XmlTask reports null here even though ThisTaskType is set.
                if (XmlRaw == null) { return null; }

                return X9TaskQueue.GetTaskType(XmlRaw);
            }
            set { }
        }


        public string TaskDescription
        {
            get{
                    if (TaskType == null) { return null; }
                    // Spacing comes from the InsertSpacesBeforeCaps extension; the Replace then
                    // turns any remaining 'ICLFile' run into 'ICL File'.
                    return TaskType.InsertSpacesBeforeCaps().Replace("ICLFile","ICL File");
               }
        }

        /// <summary>
        /// Set by each subclass constructor; written into the XML and compared by IsThisTask.
        /// </summary>
        protected  string ThisTaskType { get; set; }

        protected XAttribute XTaskType
        {
            get { return new XAttribute("TaskType", ThisTaskType); }
        }
        protected XAttribute XFileRef
        {
            get { return new XAttribute(TaskAttribute_FileRef, FileRef); }
        }
        protected XAttribute XFileID
        {
            get { return new XAttribute(TaskAttribute_FileID, FileID); }
        }
        protected XAttribute XChannelID
        {
            get { return new XAttribute(TaskAttribute_ChannelID, ChannelID); }
        }
        protected XAttribute XFileName
        {
            get { return new XAttribute(TaskAttribute_FileName, FileName); }
        }
        protected XAttribute XCalendarDaysAgo
        {
            get { return new XAttribute(TaskAttribute_DaysAgo, DaysAgo); }
        }


        /// <summary>
        /// A task built in code starts with ChannelID 1 and FileRef 0, but parsing XML that lacks
        /// those attributes yields -1 for both, so the two paths give different defaults.
        /// </summary>
        public BaseTask()
        {
            XmlRaw = null;

            FileRef = 0;
            FileID = -1;
            ChannelID = 1;
            FileName = "";
            DaysAgo = 0;
        }
        /// <summary>
        /// Needs XmlTask assigned first, because it checks the stored element against ThisTaskType.
        /// </summary>
        public bool IsThisTask()
        {
            return (X9TaskQueue.GetTaskType(XmlRaw) == ThisTaskType);
        }

        
        /// <summary>
        /// Any failure (a missing attribute, a null element or a conversion error) returns -1,
        /// which is also FileID's default, so an absent value and an explicit -1 look the same.
        /// </summary>
        public static Int64 GetLongValue(XElement x, string sAttribute)
        {
            Int64 nRV = -1;
            try
            {
                nRV = x.Attribute(sAttribute).Value.ToLong();
            }
            catch { }

            return nRV;
        }
        /// <summary>
        /// Convert.ToBoolean accepts 'True' or 'False' in any case, which is what bool.ToString
        /// writes; anything else, or a missing attribute, gives false.
        /// </summary>
        public static bool GetBoolValue(XElement x, string sAttribute)
        {
            bool bRV = false;

            try
            {
                bRV = Convert.ToBoolean(x.Attribute(sAttribute).Value);
            }
            catch { }

            return bRV;
        }
        public static Int32 GetIntValue(XElement x, string sAttribute)
        {
            return GetIntValue(x, sAttribute, -1);
        }
        /// <summary>
        /// nDefault lets callers choose the fallback, e.g. GramTask passes 0.
        /// </summary>
        public static Int32 GetIntValue(XElement x, string sAttribute, Int32 nDefault)
        {
            Int32 nRV = nDefault;
            try
            {
                nRV = x.Attribute(sAttribute).Value.ToInteger();
            }
            catch { }

            return nRV;
        }
        /// <summary>
        /// Returns an empty string, never null, when the attribute is missing.
        /// </summary>
        public static string GetStringValue(XElement x, string sAttribute)
        {
            string sRV = "";
            try
            {
                sRV = x.Attribute(sAttribute).Value;
            }
            catch { }

            return sRV;

        }

        public static Int64 GetFileRef(XElement x)
        {
            return GetLongValue(x, TaskAttribute_FileRef);
        }
        public static Int64 GetFileID(XElement x)
        {
            return GetLongValue(x, TaskAttribute_FileID);
        }
        public static int GetChannelID(XElement x)
        {
            return GetIntValue(x, TaskAttribute_ChannelID);
        }
        public static string GetFileName(XElement x)
        {
            return GetStringValue(x, TaskAttribute_FileName);
        }
        /// <summary>
        /// A missing DaysAgo attribute gives -1, although the constructor default is 0.
        /// </summary>
        public static int GeCalendartDaysAgo(XElement x)
        {
            return GetIntValue(x, TaskAttribute_DaysAgo);
        }
        /// <summary>
        /// True until XmlTask is assigned a non-null element.
        /// </summary>
        public bool IsEmpty()
        {
            return XmlRaw == null;
        }
    }
}
