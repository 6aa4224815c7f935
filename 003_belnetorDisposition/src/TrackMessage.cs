/*
 * Pairs a message text with the period number it refers to.
 */
namespace belnetor.Disposition
{
    public class TrackMessage
    {
        public string Message { get; set; }
        public int Period { get; set; }
    }
}
