// Stand-in for the Office Line COM type library OLPpsIFa90: the interface FaBeleg (a production order) that COM clients hand over.
namespace OLPpsIFa90
{
    public interface FaBeleg
    {
    }
}
