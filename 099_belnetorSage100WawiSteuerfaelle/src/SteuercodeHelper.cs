using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    /// <summary>
    /// Sets the tax codes of a document from its tax case (abaSteuerfaelle): shipping origin, country of the invoice
    /// recipient and delivery country select the case; its Besteuerung becomes the document's taxation and the tax code
    /// of its article positions. Without a shipping origin or without a matching case nothing changes.
    /// </summary>
    public class SteuercodeHelper
    {
        /// <summary>
        /// Country of the invoice recipient: for a sales document with an invoice recipient other than the customer the
        /// country of the recipient's address (A2), else the customer's country (A0).
        /// </summary>
        public static string ErmittleLandRechnungsempfaenger(Mandant man, Erfassungsart erfassungsart, string a0Land, string a0Konto, string a2Land, string vkRechnungsempfaenger)
        {
            if (erfassungsart == Erfassungsart.Verkauf && !string.IsNullOrEmpty(vkRechnungsempfaenger) && vkRechnungsempfaenger != a0Konto && !string.IsNullOrEmpty(a2Land))
                return a2Land;
            return a0Land ?? string.Empty;
        }

        /// <summary>Delivery country: the country of the delivery address (A1), else the account's country (A0).</summary>
        public static string ErmittleLieferLand(Mandant man, Erfassungsart erfassungsart, string a0Land, string a1Land)
            => string.IsNullOrEmpty(a1Land) ? a0Land ?? string.Empty : a1Land;

        /// <summary>The tax case for shipping origin, invoice-recipient country and delivery country; null when there is none
        /// or no shipping origin is given.</summary>
        public static Steuerfaelle GetSteuerfall(Mandant man, string abgangsort, string rELand, string lieferland)
            => string.IsNullOrEmpty(abgangsort) ? null : SteuerfaelleData.Get(man, abgangsort, rELand, lieferland).FirstOrDefault();

        /// <summary>
        /// Taxation of the document and tax codes of all its article positions from the tax case. A new document and a
        /// transformed one (istTransform) are treated alike.
        /// </summary>
        public static void PrepareSteuerDetails(Mandant man, Beleg beleg, bool istTransform, string abgangsort, Erfassungsart erfassungsart,
            string a0Land, string a0Konto, string a2Land, string vkRechnungsempfaenger, string a1Land)
        {
            var reLand = ErmittleLandRechnungsempfaenger(man, erfassungsart, a0Land, a0Konto, a2Land, vkRechnungsempfaenger);
            var lieferLand = ErmittleLieferLand(man, erfassungsart, a0Land, a1Land);
            var fall = GetSteuerfall(man, abgangsort, reLand, lieferLand);
            if (fall == null) return;

            beleg.Besteuerung = (short)fall.Besteuerung;
            foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                SetSteuercode(pos, fall);
        }

        /// <summary>Tax code of one position from the tax case of the given countries and shipping origin.</summary>
        public static void AktualisiereSteuerCodeInPosition(Mandant man, Erfassungsart erfassungsart, BelegPosition position, string rELand, string lieferland, string abgangsort)
        {
            var fall = GetSteuerfall(man, abgangsort, rELand, lieferland);
            if (fall != null && position != null) SetSteuercode(position, fall);
        }

        private static void SetSteuercode(BelegPosition position, Steuerfaelle fall)
        {
            position.SteuercodeOld = position.Steuercode;
            position.Steuercode = (short)fall.Besteuerung;
        }
    }
}
