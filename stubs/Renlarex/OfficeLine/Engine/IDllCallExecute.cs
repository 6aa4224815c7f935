// Stand-in for the Renlarex host: a class the host calls by name from a menu or a DLL call of the AppDesigner
// (Renlarex.OfficeLine.Engine.IDllCallExecute); Entry gets the open company.
namespace Renlarex.OfficeLine.Engine
{
    public interface IDllCallExecute
    {
        void Entry(Mandant mandant);
    }
}
