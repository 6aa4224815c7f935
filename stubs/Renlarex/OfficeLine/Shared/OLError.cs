// Stand-in for the Renlarex host: the host's error numbers (Renlarex.OfficeLine.Shared.OLError); 121 casts a number to it
// and hands it to OfficeLineException(number, message).
namespace Renlarex.OfficeLine.Shared
{
    public enum OLError
    {
    }
}
