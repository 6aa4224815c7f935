using System.Collections.ObjectModel;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Pallets keyed by CollectionKey (Versandeinheit:Belegjahr).
    /// </summary>
    public class PaletteItemCollection : KeyedCollection<string, PaletteItem>
    {
        protected override string GetKeyForItem(PaletteItem item)
        {
            return item.CollectionKey;
        }
    }
}
