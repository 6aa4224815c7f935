/*
 * Implements IGarritixCallback with an Entry method that ignores its context and always returns
 * true.
 */
using Renlarex.OfficeLine.Shared.Customizing;

namespace belnetor.Sage100.Reservierungen.Mde
{
    public class GarritixHandler : IGarritixCallback
    {
        public bool Entry(IGarritixContext context)
        {
            return true;
        }
    }
}
