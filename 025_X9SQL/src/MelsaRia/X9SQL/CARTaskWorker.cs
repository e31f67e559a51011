/*
 * Ties the CAR queue to a worker whose tasks wrap the queued XML element, which is handed back
 * unchanged when the task is turned back into XML. Both idle work and task work return true
 * without doing anything else.
 */
using System.Xml.Linq;
using MelsaRia.X9SQL.Tasks;

namespace MelsaRia.X9SQL
{
    public class CARTaskWorker : BaseTaskWorker<SuspectLoadTask>
    {
        public CARTaskWorker()
        {
            TaskQueueType = EQueueType.CAR;

            WorkerName = "CAR Task Worker";
            TaskDescription = "CAR Task";
        }

        protected override SuspectLoadTask OnGetTask(XElement x)
        {
            return new SuspectLoadTask { XmlTask = x };
        }

        protected override XElement OnGetElement(SuspectLoadTask Task)
        {
            return Task.XmlTask;
        }

        protected override bool DoIdleWork()
        {
            return true;
        }

        protected override bool OnDoTaskWork(SuspectLoadTask Task)
        {
            return true;
        }


    }
}
