/*
 * Letter-generation task that adds four attributes to the shared Task element: three flags written
 * with bool.ToString and the letter selection written as its enum number. Parsing reverses this,
 * but a missing flag reads as false and a missing selection as 0, not the constructor defaults of
 * PrepareLetters true and All.
 */
using System.Xml.Linq;
using System.Collections.Generic;

using MelsaRia;

namespace MelsaRia.X9SQL.Tasks
{
    public class GramTask : BaseTask
    {
        public const string TaskType_GenerateLetters = "GenerateNotificationLetters";

        private const string TaskAttribute_PrepareLetters = "PrepareLetters";        // bool
        private const string TaskAttribute_PrintLetters = "PrintLetters";            // bool
        private const string TaskAttribute_Redo = "Redo";                            // bool
        private const string TaskAttribute_LettersToProcess = "LettersToProcess";    // int


        public bool PrepareLetters { get; set; }
        public bool PrintLetters { get; set; }
        public bool Redo { get; set; }
        public ELettersToProcess LettersToProcess { get; set; }

        public GramTask()
            : base()
        {
            ThisTaskType = TaskType_GenerateLetters;
            PrepareLetters = true;
            PrintLetters = false;
            Redo = false;
            LettersToProcess = ELettersToProcess.All;
        }

        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>()
            { 
                new XAttribute(TaskAttribute_PrepareLetters, PrepareLetters.ToString()),
                new XAttribute(TaskAttribute_PrintLetters, PrintLetters.ToString()),
                new XAttribute(TaskAttribute_Redo, Redo.ToString()),
                new XAttribute(TaskAttribute_LettersToProcess, ((int)LettersToProcess).ToString())
            };
        }
        protected override void OnSetValues(XElement x)
        {
            PrepareLetters = GetBoolValue(x, TaskAttribute_PrepareLetters);
            PrintLetters = GetBoolValue(x, TaskAttribute_PrintLetters);
            Redo = GetBoolValue(x, TaskAttribute_Redo);
            // The cast accepts any integer, so a number outside the enum's defined values is kept
            // as it is.
            LettersToProcess = (ELettersToProcess)GetIntValue(x, TaskAttribute_LettersToProcess, 0);
        }
    }
}
