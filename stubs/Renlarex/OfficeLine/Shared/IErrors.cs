// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.IErrors: the error list of an engine object.
namespace Renlarex.OfficeLine.Shared
{
    public interface IErrors
    {
        string GetDescriptionSummary();
    }
}
