/*
 * Links a warehouse-location booking to its pallet ("Versandeinheit") positions, both for the
 * booking lifecycle hooks and for moving data between the booking and the UI data containers.
 * After a load, the hooks collect matching pallet positions into a list of flat UI items. That
 * list is stored in the booking's GARRITIX properties under
 * "belnetorVersandeinheitenPosFlatItems", next to a display string under
 * "belnetorVersandeinheitenSerialisiert". The container converters move that list, the
 * "belnetorIstVeArtikel" flag and the per-batch "belnetorChargeExtern" text in both directions,
 * and fill in 0 or an empty string when a field is absent.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.FromSage;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Helpers;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;
using DataServiceHelper = belnetor.Sage100.RealTimeData.DataServices.DataServiceHelper;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    public static class PalettenLagerErfassungsHelper
    {
        #region Remoting

        /// <summary>
        /// Returns whatever PalettenHelper.GetVersandeinheitenArtikel reports for the booking. Any
        /// exception is written to the trace log and then rethrown with "throw;", which keeps the
        /// original stack trace for the caller.
        /// </summary>
        public static bool Validate(Mandant mandant, LagerplatzBuchung lagerbuchung)
        {
            try
            {
                var result = true;

                if (result)
                    result = PalettenHelper.GetVersandeinheitenArtikel(mandant, lagerbuchung);

                return result;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Follows the same log-and-rethrow pattern as Validate, but its try block contains no
        /// steps.
        /// </summary>
        public static void Prepare(Mandant mandant, LagerplatzBuchung lagerbuchung)
        {
            try
            {
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Follows the same log-and-rethrow pattern as Validate, but its try block contains no
        /// steps.
        /// </summary>
        public static void Execute(Mandant mandant, LagerplatzBuchung lagerbuchung)
        {
            try
            {
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Follows the same log-and-rethrow pattern as Validate, but its try block contains no
        /// steps.
        /// </summary>
        public static void AfterSave(Mandant mandant, LagerplatzBuchung lagerbuchung)
        {
            try
            {
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        public static void AfterLoad(Mandant mandant, LagerplatzBuchung lagerbuchung)
        {
            try
            {
                // The boolean result is discarded here, unlike in Validate.
                PalettenHelper.GetVersandeinheitenArtikel(mandant, lagerbuchung);

                // Replaces both pallet GARRITIX properties with the positions read freshly for
                // this booking, so a loaded booking always carries a current list and display
                // string.
                PalettenToPalettePosFlatItems(mandant, lagerbuchung);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        #endregion

        #region DataContainerToLagerbuchung

        public static void DataContainerToLagerbuchung(LagerplatzBuchung lagerbuchung,
                                                       DataContainer lagerbuchungContainer)
        {
            // When the field is missing, the flag is explicitly reset to 0, so a stale value from
            // an earlier round trip is never kept. A present value is passed through
            // ConversionHelper.ToDBBoolean and then cast back to int.
            if (lagerbuchungContainer.ContainsField("belnetorIstVeArtikel"))
                lagerbuchung.GarritixProperties.IntegerValues["belnetorIstVeArtikel"] =
                    (int) ConversionHelper.ToDBBoolean(lagerbuchungContainer.GetValue<int>("belnetorIstVeArtikel"));
            else
                lagerbuchung.GarritixProperties.IntegerValues["belnetorIstVeArtikel"] = 0;

            // Unlike the flag, the pallet list is left untouched when the container has no rows
            // for it.
            DataContainerVersandeinheitenToLagerbuchung(lagerbuchung, lagerbuchungContainer);
        }

        #endregion

        #region LagerbuchungToDataContainer

        public static void LagerbuchungToDataContainer(LagerplatzBuchung lagerbuchung, DataContainer lagerbuchungChargeContainer)
        {
            // Mirrors DataContainerToLagerbuchung, writing 0 when the booking has no flag
            // parameter, so the container field is always filled.
            if (lagerbuchung.GarritixProperties.ExistParameter("belnetorIstVeArtikel"))
                lagerbuchungChargeContainer.Fill("belnetorIstVeArtikel", lagerbuchung.GarritixProperties.IntegerValues["belnetorIstVeArtikel"]);
            else
                lagerbuchungChargeContainer.Fill("belnetorIstVeArtikel", 0);

            LagerbuchungVersandeinheitenToDataContainer(lagerbuchung, lagerbuchungChargeContainer);
        }
        #endregion

        #region DataContainerChargeToLagerbuchungCharge

        public static void DataContainerChargeToLagerbuchungCharge(ChargenEintragTransfer chargenEintragTransfer,
                                                              DataContainer lagerbuchungChargeContainer)
        {
            // A missing field becomes an empty string rather than null, so the key always exists
            // for the reverse conversion below.
            if (lagerbuchungChargeContainer.ContainsField("belnetorChargeExtern"))
                chargenEintragTransfer.GARRITIXProperties.StringValues["belnetorChargeExtern"] =
                    lagerbuchungChargeContainer.GetValue<string>("belnetorChargeExtern");
            else
                chargenEintragTransfer.GARRITIXProperties.StringValues["belnetorChargeExtern"] = string.Empty;
        }
        #endregion

        #region LagerbuchungChargeToDataContainerCharge
        public static void LagerbuchungChargeToDataContainerCharge(ChargenEintragTransfer chargenEintragTransfer, DataContainer lagerbuchungChargeContainer)
        {
            // Always fills the container field, using an empty string when the batch entry has no
            // such parameter.
            if (chargenEintragTransfer.GARRITIXProperties.ExistParameter("belnetorChargeExtern"))
                lagerbuchungChargeContainer.Fill("belnetorChargeExtern", chargenEintragTransfer.GARRITIXProperties.StringValues["belnetorChargeExtern"]);
            else
                lagerbuchungChargeContainer.Fill("belnetorChargeExtern", string.Empty);
        }
        #endregion

        #region DataContainerVersandeinheitenToLagerbuchung

        private static void DataContainerVersandeinheitenToLagerbuchung(LagerplatzBuchung lagerbuchung, DataContainer lagerbuchungContainer)
        {
            // If the child set is null or empty, the method returns early. The booking then keeps
            // whatever pallet list and display string it already had, including a list built by
            // AfterLoad.
            var palettenPosFlatContainerSet = ProxyBase.GetChildProperty("belnetorVersandeinheitenPosFlatItems", lagerbuchungContainer);

            if (palettenPosFlatContainerSet == null || palettenPosFlatContainerSet.Count == 0)
                return;

            var palettenPosFlatItemUIs = new List<PalettePosFlatItemUI>();
            var tmpPalettenPosFlatItemUI = new PalettePosFlatItemUI();
            // The property list is taken once from a throwaway instance and reused for every row,
            // because it depends only on the item type.
            var properties = tmpPalettenPosFlatItemUI.GetProperties();

            foreach (DataContainer palettenPosFlatContainer in palettenPosFlatContainerSet)
            {
                // Rows marked as deleted in the UI are left out. The GARRITIX property list is then
                // rebuilt from the remaining rows only.
                if (palettenPosFlatContainer.State == DataContainerState.Deleted)
                    continue;

                // A fresh item is created per row, so each list entry is a distinct object even
                // though the variable is reused.
                tmpPalettenPosFlatItemUI = new PalettePosFlatItemUI();

                ProxyBase.ContainerToObject(palettenPosFlatContainer, properties, tmpPalettenPosFlatItemUI, "");

                // Reverses the encoding done in LagerbuchungVersandeinheitenToDataContainer: the
                // Base64 version stamp is decoded and turned back into the byte-array timestamp.
                tmpPalettenPosFlatItemUI.Timestamp = ConverterTools.StringToByteArray(palettenPosFlatContainer.VersionStamp.Base64Decode());

                palettenPosFlatItemUIs.Add(tmpPalettenPosFlatItemUI);
            }

            // Overwrites both GARRITIX entries with the surviving rows. If every row was marked
            // deleted, the list becomes empty and the display string becomes "".
            VersandeinheitenToLagerbuchungGarritixProperties(lagerbuchung, palettenPosFlatItemUIs);
        }
        #endregion

        #region LagerbuchungVersandeinheitenToDataContainer

        private static void LagerbuchungVersandeinheitenToDataContainer(LagerplatzBuchung lagerbuchung, DataContainer lagerbuchungContainer)
        {
            var palettenPosFlatItems = new List<PalettePosFlatItemUI>();

            // The pattern match also guards against a value of another type. In that case, or when
            // the parameter is absent, an empty set is written, so the child property is always
            // replaced.
            if (lagerbuchung.GarritixProperties.ExistParameter("belnetorVersandeinheitenPosFlatItems") &&
                lagerbuchung.GarritixProperties.ObjectValues["belnetorVersandeinheitenPosFlatItems"] is List<PalettePosFlatItemUI> palPosUIs)
                palettenPosFlatItems.AddRange(palPosUIs);

            var properties = new PalettePosFlatItemUI().GetProperties();
            var palettenPosFlatContainerSet = new DataContainerSet();

            foreach (var palettenPosFlatItem in palettenPosFlatItems)
            {
                var palettenPosFlatContainer = new DataContainer();

                ProxyBase.ObjectToContainer(palettenPosFlatItem, palettenPosFlatContainer, "", properties);

                // The row key is made of the pallet's Versandeinheit, Belegjahr and StID plus the
                // booking handle. The same pallet position therefore gets a different key under
                // each booking.
                var keyValues = new[]
                                {
                                    ConversionHelper.ToString(palettenPosFlatItem.Versandeinheit),
                                    ConversionHelper.ToString(palettenPosFlatItem.Belegjahr),
                                    ConversionHelper.ToString(palettenPosFlatItem.StID),
                                    ConversionHelper.ToString(lagerbuchung.BuchungsHandle)
                                };

                palettenPosFlatContainer.KeyValue = DataServiceHelper.EncodeKeys(keyValues);
                // Turns the byte-array timestamp into a string and Base64-encodes it, so it can
                // round-trip through DataContainerVersandeinheitenToLagerbuchung.
                palettenPosFlatContainer.VersionStamp = ConverterTools.ByteArrayToString(palettenPosFlatItem.Timestamp).Base64Encode();

                palettenPosFlatContainerSet.Add(palettenPosFlatContainer);
            }

            ProxyBase.SetChildProperty("belnetorVersandeinheitenPosFlatItems", palettenPosFlatContainerSet, lagerbuchungContainer);

            // The display string is carried over as-is, or "" if the booking has none.
            if (lagerbuchung.GarritixProperties.ExistParameter("belnetorVersandeinheitenSerialisiert"))
                lagerbuchungContainer.Fill("belnetorVersandeinheitenSerialisiert", lagerbuchung.GarritixProperties.StringValues["belnetorVersandeinheitenSerialisiert"]);
            else
                lagerbuchungContainer.Fill("belnetorVersandeinheitenSerialisiert", "");
        }
        #endregion

        #region PalettenToPalettePosFlatItems

        private static void PalettenToPalettePosFlatItems(Mandant mandant, LagerplatzBuchung lagerbuchung)
        {
            var palettenPosFlatItems = new List<PalettePosFlatItemUI>();
            var palettenItemCollection = PalettenDataLager.GetPaletten(mandant, lagerbuchung);
            var palettenManager = PalettenDataLager.GetPalettenManager(mandant, lagerbuchung);

            // Flattens the positions of all pallets for this booking and keeps only those with the
            // booking's article number and characteristic handle and a non-zero base quantity.
            // Negative base quantities pass the filter.
            foreach (var palPos in palettenItemCollection.SelectMany(b => b.Positionen.Where(p => p.Artikelnummer == lagerbuchung.Artikelnummer &&
                                                                                                  p.AuspraegungID == lagerbuchung.AuspraegungsHandle &&
                                                                                                  p.MengeBasis != 0)))
            {
                // The master record is looked up only for its ParentPalette, which supplies the
                // release status and the running number in GetPalettePosFlatItem.
                PalettePosItem palPosStamm = palettenManager.GetPalettePosStamm(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID);
                PalettePosFlatItemUI palettenPosFlatItem = GetPalettePosFlatItem(palPos, palPosStamm, lagerbuchung.BuchungsHandle);
                palettenPosFlatItems.Add(palettenPosFlatItem);
            }

            VersandeinheitenToLagerbuchungGarritixProperties(lagerbuchung, palettenPosFlatItems);
        }

        /// <summary>
        /// Both GARRITIX entries are always set together, so the list and its display string stay
        /// in step.
        /// </summary>
        private static void VersandeinheitenToLagerbuchungGarritixProperties(
            LagerplatzBuchung lagerbuchung, List<PalettePosFlatItemUI> palettenPosFlatItems)
        {
            lagerbuchung.GarritixProperties.ObjectValues["belnetorVersandeinheitenPosFlatItems"] = palettenPosFlatItems;
            // Items are joined with "," and no space. For example, Versandeinheit "VE1", Menge
            // 12.5, MengeNKS 2 and unit "kg" give "VE1 (12.50 kg)", with the number formatted by
            // the current culture. A null Menge is shown as 0.
            lagerbuchung.GarritixProperties.StringValues["belnetorVersandeinheitenSerialisiert"] =
                string.Join(",", palettenPosFlatItems.Select(b => $"{b.Versandeinheit} ({b.Menge.GetValueOrDefault().ToString($"N{b.MengeNKS}")} {b.Mengeneinheit})"));
        }

        /// <summary>
        /// Copies the position's identity and quantities, and stores the booking id as a string
        /// key. Batches are joined as "charge (quantity unit)" and serial numbers as a plain list,
        /// both separated by ", ". Batch quantities always use the base-quantity decimals and base
        /// unit, whatever quantity kind the position has.
        /// </summary>
        private static PalettePosFlatItemUI GetPalettePosFlatItem(PalettePosItem palPos, PalettePosItem palPosStamm, int buchungsId)
        {
            var result = new PalettePosFlatItemUI
                         {
                             Mandant = palPos.Mandant,
                             Versandeinheit = palPos.Versandeinheit,
                             Belegjahr = palPos.Belegjahr,
                             StID = palPos.StID,
                             Artikelnummer = palPos.Artikelnummer,
                             AuspraegungID = palPos.AuspraegungID,
                             Menge = palPos.Menge,
                             Mengeneinheit = palPos.Mengeneinheit,
                             MengeBasis = palPos.MengeBasis,
                             MengeBasisEinheit = palPos.MengeBasisEinheit,
                             MengeBasisNKS = palPos.MengeBasisNKS,
                             BuchungsKey = buchungsId.ToString(),
                             ChargenShow = string.Join(", ", palPos.Chargen.Select(b => $"{b.Charge} ({b.Menge.ToString($"N{palPos.MengeBasisNKS}")} {palPos.MengeBasisEinheit})")),
                             SeriennummernShow = string.Join(", ", palPos.Seriennummern.Select(b => b.Seriennummer)),
                             FreigabeStatus = palPosStamm.ParentPalette.FreigabeStatus,
                             LfdNummerInFA = palPosStamm.ParentPalette.LfdNummerInFA,
                             Timestamp = palPos.Timestamp
                         };

            // Picks the decimal places for Menge according to the position's quantity kind. For
            // example, an EVK position uses MengeVKNKS, so Menge is displayed with that many
            // decimals.
            switch (palPos.MengeArt)
            {
                case ArtikelMengenart.Eher_Basismenge_kleiner_3:
                    result.MengeNKS = palPos.MengeBasisNKS;
                    break;
                case ArtikelMengenart.EVK:
                    result.MengeNKS = palPos.MengeVKNKS;
                    break;
                case ArtikelMengenart.EVP:
                    result.MengeNKS = palPos.MengeVPNKS;
                    break;
                case ArtikelMengenart.Lagermenge:
                    result.MengeNKS = palPos.MengeLagerNKS;
                    break;
                default:
                    // Any quantity kind not listed above falls back to three decimal places.
                    result.MengeNKS = 3;
                    break;
            }

            return result;
        }
        #endregion
    }
}
