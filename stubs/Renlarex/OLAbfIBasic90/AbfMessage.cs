// Stand-in for the Office Line COM type library OLAbfIBasic90: the interface AbfMessage (progress/status messages) that
// COM clients hand over.
namespace OLAbfIBasic90
{
    public interface AbfMessage
    {
    }
}
