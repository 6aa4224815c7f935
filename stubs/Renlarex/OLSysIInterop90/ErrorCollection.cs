// Stand-in for the Office Line COM type library OLSysIInterop90: the interface ErrorCollection that COM clients hand over.
namespace OLSysIInterop90
{
    public interface ErrorCollection
    {
    }
}
