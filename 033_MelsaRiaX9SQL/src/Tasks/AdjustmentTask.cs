/*
 * Task type with no attributes of its own; it only sets TaskType to GenerateAdjustmentFile.
 */
namespace MelsaRia.X9SQL.Tasks
{
    public class AdjustmentTask : BaseTask
    {
        public const string TaskType_GenerateAdjustmentFile = "GenerateAdjustmentFile";

        public AdjustmentTask()
            : base()
        {
            ThisTaskType = TaskType_GenerateAdjustmentFile;
        }
    }
}
