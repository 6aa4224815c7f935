/*
 * Adds a Seriennummer string to the base FreigabeCommandItem of the parent namespace.
 */
namespace belnetor.RENROZO.Seriennummern
{
    public class FreigabeCommandItem : belnetor.RENROZO.FreigabeCommandItem
    {
        public string Seriennummer { get; set; }
    }
}
