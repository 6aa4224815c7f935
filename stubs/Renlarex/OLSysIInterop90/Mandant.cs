// Stand-in for the Office Line COM type library OLSysIInterop90: the interface Mandant that COM clients hand over.
namespace OLSysIInterop90
{
    public interface Mandant
    {
    }
}
