// Stand-in for the Renlarex host: the base class of the host's tasks (Renlarex.OfficeLine.Engine.TaskBase); the task
// engine (Mandant.CreateTask) gives each task its company.
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Engine
{
    public abstract class TaskBase : ITask
    {
        public Mandant Mandant { get; set; }
    }
}
