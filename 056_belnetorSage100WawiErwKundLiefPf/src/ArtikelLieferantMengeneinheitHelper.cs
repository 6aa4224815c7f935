/*
 * Switches a document position to a supplier purchase unit and copies the supplier's order number,
 * descriptions, price, discount and unit conversion onto it. The public method looks the unit up
 * including the Sage source, then applies text, price and quantity details in that order, and
 * finally recalculates the position and its document. Price must come before quantities, because
 * the price conversion reads the position's old conversion factor and Mengenart, which the
 * quantity step overwrites.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege
{
    public static class ArtikelLieferantMengeneinheitHelper
    {
        public static void SetArtikelLieferantMengeneinheit(Mandant mandant, BelegPosition belegPosition, string einkaufsmengeneinheit)
        {
            // Nothing changes when the position already uses the requested unit, compared
            // case-insensitively; both units must be non-null.
            if (belegPosition.Mengeneinheit.ToLower() == einkaufsmengeneinheit.ToLower())
                return;

            var item = ArtikelLieferantMengeneinheitData.Get(mandant, belegPosition.Parent.A0Konto, belegPosition.Artikelnummer, belegPosition.AuspraegungsHandle, einkaufsmengeneinheit, true);

            if (item == null)
                return;

            SetBezeichnungDetails(belegPosition, item);

            SetPreisDetails(belegPosition, item);

            SetMengenDetails(belegPosition, item);

            // IstEinzelpreisManuell is cleared only for the two Calculate calls and restored
            // afterwards. This keeps the value SetPreisDetails left on the position, which is true
            // when a supplier price was taken.
            var istManuell = belegPosition.IstEinzelpreisManuell;

            belegPosition.IstEinzelpreisManuell = false;

            belegPosition.Calculate();

            belegPosition.Parent.Calculate(false);

            belegPosition.IstEinzelpreisManuell = istManuell;

            belegPosition.HatLieferantenzuordnung = true;
        }

        private static void SetBezeichnungDetails(BelegPosition belegPosition, ArtikelLieferantMengeneinheitItem item)
        {
            if (!string.IsNullOrWhiteSpace(item.Bestellnummer))
                belegPosition.EKBestellnummer = item.Bestellnummer;

            if (!string.IsNullOrWhiteSpace(item.Bezeichnung1))
                belegPosition.EKReferenzbezeichnung1 = item.Bezeichnung1;
            
            if (!string.IsNullOrWhiteSpace(item.Bezeichnung2))
                belegPosition.EKReferenzbezeichnung2 = item.Bezeichnung2;
        }

        private static void SetMengenDetails(BelegPosition belegPosition, ArtikelLieferantMengeneinheitItem item)
        {
            belegPosition.Mengenart = ArtikelMengenart.Kommunikation;
            belegPosition.Mengeneinheit = item.Einkaufsmengeneinheit;
            belegPosition.HandelMengeneinheit = item.Einkaufsmengeneinheit;
            belegPosition.UmrechnungsfaktorHandelME = item.UmrechnungsfaktorEK;
            belegPosition.MengeHandelNks = item.DezimalstellenEK.GetValueOrDefault();
            belegPosition.RefreshBasismenge(true);
            // With unit Karton, base unit Stück and factor 12, the text reads 1 Karton enthält 12
            // Stück; the factor is rounded to the base quantity's decimal places.
            belegPosition.UmrechnungstextBasisHandel = $"1 {belegPosition.HandelMengeneinheit} enthält {Renlarex.OfficeLine.Shared.Mathematic.Round(belegPosition.UmrechnungsfaktorHandelME, belegPosition.MengeBasisNks)} {belegPosition.BasisMengeneinheit}";
        }

        private static void SetPreisDetails(BelegPosition belegPosition, ArtikelLieferantMengeneinheitItem item)
        {
            if (item.Einzelpreis.GetValueOrDefault() != decimal.Zero)
            {
                belegPosition.Einzelpreis = item.Einzelpreis.GetValueOrDefault();
                // A missing or non-positive supplier price unit falls back to 1.
                belegPosition.Preiseinheit = item.PreiseinheitEK.GetValueOrDefault() > 0 ? item.PreiseinheitEK.GetValueOrDefault() : (short)1;
                belegPosition.IstEinzelpreisManuell = true;
            }
            else if (belegPosition.Einzelpreis != decimal.Zero && belegPosition.Mengenart != ArtikelMengenart.Kommunikation)
            {
                // Without a supplier price, an existing price is converted from the position's old
                // handling-unit factor to the supplier factor, scaled by Preisquotient before and
                // after the conversion. A position already in Kommunikation mode keeps its price.
                decimal einzelpreis = belegPosition.Einzelpreis * belegPosition.Preisquotient;
                einzelpreis = ArtikelMengen.Transform(einzelpreis, belegPosition.UmrechnungsfaktorHandelME, false, belegPosition.EinzelpreisNks, 0);
                einzelpreis = ArtikelMengen.Transform(einzelpreis, item.UmrechnungsfaktorEK, true, belegPosition.EinzelpreisNks, 0);
                belegPosition.Einzelpreis = einzelpreis / belegPosition.Preisquotient;
            }

            if (item.Rabattsatz.HasValue)
                belegPosition.Rabatt = item.Rabattsatz.GetValueOrDefault();
        }
    }
}
