/*
 * Extends the shared ArtikelItem with an ArtikelEan list that starts empty, so callers can add to
 * it at once.
 */
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class ArtikelItem : Shared.Data.ArtikelItem 
    {
        public List<ArtikelEanItem> ArtikelEan { get; set; } = new List<ArtikelEanItem>();

    }
}
