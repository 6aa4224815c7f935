// Stand-in for the Renlarex host: a task of the host's task engine (Renlarex.OfficeLine.Shared.ITask), as Mandant.CreateTask hands it out.
namespace Renlarex.OfficeLine.Shared
{
    public interface ITask
    {
        Renlarex.OfficeLine.Engine.Mandant Mandant { get; }
    }
}
