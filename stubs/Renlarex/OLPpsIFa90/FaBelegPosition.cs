// Stand-in for the Office Line COM type library OLPpsIFa90: the interface FaBelegPosition (a production order position)
// that COM clients hand over.
namespace OLPpsIFa90
{
    public interface FaBelegPosition
    {
    }
}
