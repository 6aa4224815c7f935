// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.ParameterBagValueCollection<T>: the values of one type
// in a ParameterBag (ParameterBag.TypedValues<T> is one).
namespace Renlarex.OfficeLine.Shared
{
    public abstract class ParameterBagValueCollection<T>
    {
        public abstract T this[string key] { get; set; }
    }
}
