using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel
{
    public static class BelegStuecklisteExt
    {
        /// <summary>
        /// Wandelt einen Artikel BelegStueckliste nach BelegPosition
        /// Wird gebraucht bei Berechung von Listenpreisen für die Unterartikel/Bauteile einer Stückliste
        /// Quelle: Recalc.cs :: Stuecklisten-Inline-Positionen-Tab aktualisieren
        /// siehe auch BelegPositionExt.CloneStuecklisteToStuecklisteInlinePositionen in IntegrationLogikShared
        /// </summary>
        public static BelegPosition ToBelegPosition(this BelegStueckliste stuecklisteItem, BelegPosition belegPositionSource)
        {
            // Unterstücklistenartikel zu BelegPosition umbauen: 1:n-Beziehung
            var pos = new BelegPosition(belegPositionSource.Parent);
            // Line type must be set before the article so that the article data is loaded for an
            // article line.
            pos.Initialize(Positionstyp.Artikel);
            pos.SetArtikel(stuecklisteItem.Artikelnummer, stuecklisteItem.AuspraegungsHandle);
            pos.Positionsnummer = belegPositionSource.Positionsnummer;
            pos.Liefertermin = belegPositionSource.Liefertermin;
            pos.Lieferwoche = belegPositionSource.Lieferwoche;
            pos.MengeBasis = stuecklisteItem.MengeBasis;

            if (belegPositionSource.Parent.Erfassungsart == Erfassungsart.Verkauf)
                pos.VKProjektEKPreisPositionsHandle = stuecklisteItem.ProjektEKPreisPositionsHandle;

            // Quantity in the line's quantity unit is derived from the base quantity and its
            // decimal places.
            pos.Menge = pos.get_MengeMitMengenart(stuecklisteItem.MengeBasis, stuecklisteItem.MengeBasisNks);

            // Storage places are copied into a new collection so the new line does not share them
            // with the bill-of-material part.
            if (stuecklisteItem.Lagerplatz != null && stuecklisteItem.Lagerplatz.Count > 0)
            {
                pos.Lagerplatz = new LagerPositionCollection();
                BasicFunctions.CopyValuesCollectionLagerplatz(stuecklisteItem.Lagerplatz, pos.Lagerplatz);
            }

            pos.Stueckliste = pos.CloneDataStuecklisteToStueckliste(stuecklisteItem.Stuecklisten);

            // Quantity is refreshed before pricing because the article price can depend on the
            // quantity.
            pos.RefreshMenge(true);
            if (stuecklisteItem.IstEinzelpreisManuell)
                pos.Einzelpreis = stuecklisteItem.Einzelpreis;
            else
                pos.RefreshArtikelpreis();

            // Setzt alle Felder des Projektvorgangs / Felder Strukturierungs-Spalten in Positionstabelle VK
            // => Spalten orig.Belegnummer, orig.Fremdnummer, orig.FremdwaehrungsCode 
            BelegPositionExt.UpdateVorgangsReferenzen(pos);
            // Calculate runs last so amounts reflect price, quantity and process references set
            // above.
            pos.Calculate();

            // In GARRITIXProperties reinschreiben, dass es eine Stücklisteninlinepos. ist und die ID der Stücklistenartikelpos. des Hauptbeleges ist
            pos.GARRITIXProperties.IntegerValues["belnetorReferenzBelPosId"] = belegPositionSource.HandleNew;
            return pos;
        }

        public static void RemoveEmptyLagerPos(this BelegStueckliste stuecklisteItem)
        {
            // Storage places with zero base quantity are dropped; Lagerplatz must not be null
            // here.
            stuecklisteItem.Lagerplatz.Remove(l => l.MengeBasis == 0);
        }

        public static belnetor.Shared.Data.ArtikelItem ArtikelItem(this BelegStueckliste stuecklisteItem, Renlarex.OfficeLine.Engine.Mandant man)
        {
            var artikelItem = stuecklisteItem.GARRITIXProperties.ExistParameter("belnetorArtikelItem") ? stuecklisteItem.GARRITIXProperties.ObjectValues["belnetorArtikelItem"] as belnetor.Shared.Data.ArtikelItem : belnetor.Shared.Data.ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stuecklisteItem.Artikelnummer, true);
            // The cached article is reused only when it still belongs to this part's article
            // number, otherwise it is read again.
            if (artikelItem?.Artikelnummer != stuecklisteItem.Artikelnummer)
                artikelItem = belnetor.Shared.Data.ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, stuecklisteItem.Artikelnummer, true); // Unterartikel aus Stückliste immer als SQl lesen
            stuecklisteItem.GARRITIXProperties.ObjectValues["belnetorArtikelItem"] = artikelItem; // der alta Artikel bleibt solange in use, wie die Unterartikel aus der Stückliste des alten Artikels bearbeitet werden
            return artikelItem;
        }

        public static belnetor.Shared.Data.ArtikelVariantItem ArtikelVariant(this BelegStueckliste stuecklisteItem, Renlarex.OfficeLine.Engine.Mandant man)
        {
            var artikel = stuecklisteItem.ArtikelItem(man);
            // Returns null when the article or a variant with the part's characteristic handle is
            // not found.
            return artikel?.Varianten.FirstOrDefault(v => v.AuspraegungID == stuecklisteItem.AuspraegungsHandle);
        }
    }
}
