/*
 * Static pallet helpers. One checks whether an inventory count line has pallets. Others copy
 * user-defined fields from pallet masters and pallet positions onto MDE positions and their
 * articles, and fill reference number fields on the pallet master. Another marks a pallet master
 * as processed for a production feedback.
 */
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Lager.Inventur;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;

using belnetor.Sage100.Integration;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Helpers
{
    public static class PalettenHelper
    {
        /// <summary>
        /// Returns false when the table abaIVPaletten does not exist on the current connection and
        /// transaction, or when the count list has no such position. Otherwise it builds an
        /// inventory pallet manager from the count list header, using the default date when
        /// Erfassungsdatum is null, and reports whether any pallet belongs to the position.
        /// </summary>
        public static bool InventurPalettenExists(Mandant mandant, int zaehllisteId, int position)
        {
            var exists = DataSchemaHelper.ObjectExists(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), "abaIVPaletten");
            if (!exists) return false;

            IVBelegePositionenItem belegPosition = InventurProvider.GetBelegPosition(mandant, zaehllisteId, position);
            if (belegPosition == null) return false;

            InventurBelegItem header = InventurBelegData.Get(mandant, zaehllisteId, InventurTableMode.Standard, false);

            var pm = new PalettenManagerInventur(
                mandant,
                mandant.GetMitarbeiternummer(mandant.Benutzer.Name),
                header.Erfassungsdatum ?? default,
                header.Jahr,
                zaehllisteId,
                TrackingEventType.ReferenceToInventurDetails, null, null, null);

            var palettenItemCollection = pm.GetPaletten(belegPosition);

            return palettenItemCollection.Any();
        }


        /// <summary>
        /// Only top-level Positionen with at least one pallet reference are visited. The pallet
        /// position comes from the movement result stored during preparation when there is one;
        /// otherwise antok.PalettePosition() is used. In both cases the master header is included.
        /// </summary>
        public static void UpdatePalettenUserFields(MdeBeleg mdeBeleg, PalettenManager palettenManager)
        {
            foreach (MdeBelegPositionReferenz mdeReferenz in mdeBeleg.Positionen.SelectMany(b => b.Referenzen).Where(b => b.Paletten.Any()))
            {
                foreach (MdeBelegPositionReferenzPal antok in mdeReferenz.Paletten)
                {
                    var palBewegung = antok.GetPaletteBewegung();
                    PalettePosItem palPosId = null;
                    if (palBewegung is object && palBewegung.PalPosResult is object)
                    {
                        palPosId = palBewegung.PalPosResult;
                    }
                    else
                    {
                        palPosId = antok.PalettePosition();
                    }

                    SetPalStammDetails(mdeReferenz.Parent, palettenManager, palPosId, true);

                }
            }
        }

        /// <summary>
        /// The master's fields and reference numbers are applied first. Then each of its positions
        /// is applied without re-reading the header.
        /// </summary>
        public static void SetPalStammDetails(MdeBelegPosition mdePos, PalettenManager palettenManager, PaletteItem palStamm)
        {
            mdePos.UserDefinedFields.Overwrite(palStamm.UserDefinedFields, false);

            SetPaletteDetailsSpecial(palStamm, mdePos);

            foreach (PalettePosItem palPos in palStamm.Positionen)
            {
                SetPalStammDetails(mdePos, palettenManager, palPos, false);
            }
        }

        /// <summary>
        /// A null position does nothing. With mitPaletteHeader, the master is looked up by
        /// Versandeinheit and Belegjahr and applied first. The position's fields then go to the
        /// article item, when there is one, and to the MDE position.
        /// </summary>
        private static void SetPalStammDetails(MdeBelegPosition mdePos, PalettenManager palettenManager, PalettePosItem palPos, bool mitPaletteHeader)
        {
            if (palPos == null) return;

            if (mitPaletteHeader)
            {
                PaletteItem palStamm = palettenManager.GetPaletteStamm(palPos.Versandeinheit, palPos.Belegjahr);
                mdePos.UserDefinedFields.Overwrite(palStamm.UserDefinedFields, false);
                SetPaletteDetailsSpecial(palStamm, mdePos);
            }

            mdePos.ArtikelItem?.UserDefinedFields.Overwrite(palPos.UserDefinedFields, false);
            mdePos.UserDefinedFields.Overwrite(palPos.UserDefinedFields, false);
        }

        /// <summary>
        /// Has an effect only when RueckmeldungTyp is 6; any other type leaves the pallet
        /// untouched. The master receives the feedback's BelegHandle as ProdAuftragNr, both
        /// processed flags and the document date as scan date before its load carriers are
        /// initialised.
        /// </summary>
        public static void SetPalStammProduktionsDetails(Mandant mandant, Rueckmeldung rm, MdeBelegPosition mdePos, PalettenManager palettenManager, PalettePosItem palPos)
        {
            if (rm.RueckmeldungTyp == 6)
            {
                PaletteItem palStamm = palettenManager.GetPaletteStamm(palPos.Versandeinheit, palPos.Belegjahr);
                palStamm.ProdAuftragNr = rm.BelegHandle;
                palStamm.IstVerarbeitet2Fertigmeldung = true;
                palStamm.IstScanVerarbeitet = true;
                palStamm.GescanntDatum = mdePos.Parent.Belegdatum;
                PaletteDataFunctions.InitLadungstraegerCyreren(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, rm.BelegHandle, palStamm);
            }
        }

        /// <summary>
        /// The reference type and number come from the document header and are overridden by
        /// non-blank values on the first reference. Example: header type "A" with a first reference
        /// that has a blank type and number "B7" writes "A" and "B7". A field is written only if it
        /// exists and the chosen value is not blank.
        /// </summary>
        private static void SetPaletteDetailsSpecial(PaletteItem paletteItem, MdeBelegPosition mdePos)
        {
            var referenzTyp = mdePos.Parent.ReferenzTyp;
            var referenznummer = mdePos.Parent.Referenznummer;
            if (mdePos.Referenzen.Any())
            {
                var pRef = mdePos.Referenzen[0];
                if (!string.IsNullOrWhiteSpace(pRef.ReferenzTyp)) referenzTyp = pRef.ReferenzTyp;
                if (!string.IsNullOrWhiteSpace(pRef.Referenznummer)) referenznummer = pRef.Referenznummer;
            }
            if (paletteItem.UserDefinedFields.Contains("USER_BelegnummerTyp") && !string.IsNullOrWhiteSpace(referenzTyp))
                paletteItem.UserDefinedFields["USER_BelegnummerTyp"].Value = referenzTyp;
            if (paletteItem.UserDefinedFields.Contains("USER_Belegnummer") && !string.IsNullOrWhiteSpace(referenznummer))
                paletteItem.UserDefinedFields["USER_Belegnummer"].Value = referenznummer;
        }
    }
}
