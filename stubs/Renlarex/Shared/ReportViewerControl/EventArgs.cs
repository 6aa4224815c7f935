// Stand-in for the Renlarex host: the event argument with one value that the report viewer raises.
namespace Renlarex.Shared.ReportViewerControl
{
    public class EventArgs<T> : System.EventArgs
    {
        public EventArgs(T value) { Value = value; }
        public T Value { get; }
    }
}
