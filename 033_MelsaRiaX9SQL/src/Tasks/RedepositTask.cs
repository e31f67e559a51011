/*
 * Task type with no extra attributes; it only sets TaskType to GenerateRedepositFile so the shared
 * Task element identifies it.
 */
using MelsaRia.X9SQL.Tasks;

namespace MelsaRia.X9SQL.Tasks
{
    public class RedepositTask : BaseTask
    {
        public const string TaskType_GenerateRedepositFile = "GenerateRedepositFile";

        public RedepositTask()
            : base()
        {
            ThisTaskType = TaskType_GenerateRedepositFile;
        }
    }
}
