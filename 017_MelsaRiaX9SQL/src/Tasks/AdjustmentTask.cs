/*
 * Tags an adjustment-file task by setting the inherited task type to this class's constant.
 */
namespace MelsaRia.X9SQL.Tasks
{

    public class AdjustmentTask : BaseTask
    {
        public AdjustmentTask()
        {
            ThisTaskType = TaskType_GenerateAdjustmentFile;
        }
        public const string TaskType_GenerateAdjustmentFile = "GenerateAdjustmentFile";

    }
}
