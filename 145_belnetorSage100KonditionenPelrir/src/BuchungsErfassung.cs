/*
 * Defines one public string constant holding the currency code EUR.
 */
namespace belnetor.Sage100.Konditionen.Pelriro{
    public class BuchungsErfassung {
        public const string EUR = "EUR";
    
    }
}
