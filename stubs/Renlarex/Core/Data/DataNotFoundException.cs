// Stand-in for the Renlarex host: the record a data action asks for does not exist (Renlarex.Core.Data).
namespace Renlarex.Core.Data
{
    public class DataNotFoundException : System.Exception
    {
        public DataNotFoundException() { }
        public DataNotFoundException(string message) : base(message) { }
    }
}
