// Stand-in for the Renlarex host: the kind of a command of the generic connection (Renlarex.OfficeLine.Data.GenericCommandType).
namespace Renlarex.OfficeLine.Data
{
    public enum GenericCommandType
    {
        Text = 0,
        StoredProcedure = 1
    }
}
