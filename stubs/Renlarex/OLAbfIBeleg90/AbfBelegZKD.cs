// Stand-in for the Office Line COM type library OLAbfIBeleg90: the document interface AbfBelegZKD that COM clients hand over.
namespace OLAbfIBeleg90
{
    public interface AbfBelegZKD
    {
    }
}
