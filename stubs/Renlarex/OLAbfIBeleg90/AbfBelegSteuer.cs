// Stand-in for the Office Line COM type library OLAbfIBeleg90: the document interface AbfBelegSteuer that COM clients hand over.
namespace OLAbfIBeleg90
{
    public interface AbfBelegSteuer
    {
    }
}
