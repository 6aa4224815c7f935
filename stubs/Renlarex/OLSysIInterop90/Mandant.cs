// Stand-in for the Office Line COM type library OLSysIInterop90: the interface Mandant that COM clients hand over.
namespace OLSysIInterop90
{
    public interface Mandant
    {
        /// <summary>The company's user-defined fields of a class (a UserPropertyCollection).</summary>
        object colUserProperties(string className);
    }
}
