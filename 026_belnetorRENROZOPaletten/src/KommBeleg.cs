using System.Linq;
using System.Data;
using System.Collections.Generic;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Sammelt alle aus verschiedenen Paletten zusammengestellten Positionen auf einer Kommissionierpalette.
    /// </summary>
    /// <remarks>bzw. der Kommission</remarks>
    public class KommBeleg
    {
        /// <summary>
        /// The destination palette that collects the positions. It is set once in the constructor.
        /// </summary>
        private readonly PaletteItem _resultPalette;

        public PaletteItem ResultPalette
        {
            get { return _resultPalette; }
        }

        public KommBeleg(PaletteItem palette)
        {
            _resultPalette = palette;
        }

        /// <summary>
        /// fügt eine Position zur Kommissionierpalette hinzu
        /// </summary>
        /// <param name="menge">Menge, die von der</param>
        /// <param name="sourcePalPos">Ursprüngliche Palettenposition</param>
        /// <param name="artikelZusammenfassen">Artikel zusammenfassen oder nicht (Mandantenflag)</param>
        /// <returns>Neue Position auf der Zielpalette</returns>
        internal PalettePosItem AddPosition(MengePositionItem menge, PalettePosItem sourcePalPos, bool artikelZusammenfassen)
        {
            PalettePosItem newPalPos = null;

            // When positions are merged, the quantity is added to an existing position with the
            // same article and variant instead of creating a new one.
            if (artikelZusammenfassen)
                newPalPos = ResultPalette.Positionen.FirstOrDefault(p => p.Artikelnummer == sourcePalPos.Artikelnummer && p.AuspraegungID == sourcePalPos.AuspraegungID);

            if (newPalPos == null)
                newPalPos = ResultPalette.AddPosition(sourcePalPos);
            
            newPalPos.AddMenge(menge);
            // Any palette that receives a position is marked as being in stock.
            ResultPalette.IstInBestand = true;

            // Die Destination Palette bekommt den Lagerplatz von der Source Palette mit
            if (ResultPalette.LagerplatzID.GetValueOrDefault() == 0)
                ResultPalette.LagerplatzID = sourcePalPos.ParentPalette.LagerplatzID;

            // Die Destination Palette gibt den kleinsten Status aus der Source Palette mit
            ResultPalette.FreigabeStatus = FreigabeCalculator.GetFreigabestatus(ResultPalette.FreigabeStatus, sourcePalPos.ParentPalette.FreigabeStatus);

            return newPalPos;
        }

        /// <summary>
        /// Create new Row without any referefence to Existing Palette
        /// </summary>
        public PalettePosItem AddPosition(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, ArtikelVariantItem variant, MengePositionItem menge, bool artikelZusammenerfassen)
        {
            PalettePosItem newPalPos = null;

            if (artikelZusammenerfassen)
                newPalPos = ResultPalette.Positionen.FirstOrDefault(p => p.Artikelnummer == artikel.Artikelnummer && p.AuspraegungID == variant.AuspraegungID);

            if (newPalPos == null)
                newPalPos = ResultPalette.AddPosition(artikel, variant.AuspraegungID, 0, UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, new PalettePosItem().UserDefinedFieldsClassName));

            newPalPos.AddMenge(menge);
            ResultPalette.IstInBestand = true;

            return newPalPos;
        }

    }
}
