// Stand-in for the Office Line COM type library OLSysIInterop90: the interface ParameterBag that COM clients get.
namespace OLSysIInterop90
{
    public interface ParameterBag
    {
    }
}
