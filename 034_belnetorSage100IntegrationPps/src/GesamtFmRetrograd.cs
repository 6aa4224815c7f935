/*
 * Decides whether a material or cut-off position of a production order is booked retrogradely
 * during the overall completion report. GesamtFm.Prepare calls GetBuchenModus once per order
 * header to resolve the mode from the order's USER_Standort location. It then calls
 * IsRetrogradMaterial with that mode for each active MA and VS position and skips positions for
 * which it returns false. When Config.IgnoreKennzeichenRetrogradBuchenMaterial is set,
 * IsRetrogradMaterial is not called at all.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using System.Data;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Integration.Standort.Data;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Pps
{
    public static class GesamtFmRetrograd
    {
        /// <summary>
        /// Hole den Buchenmodus für den Standort
        /// </summary>
        /// <param name="man"></param>
        /// <param name="faBeleg"></param>
        /// <returns></returns>
        public static RetrogradBuchenModus GetBuchenModus(Mandant man, Beleg faBeleg)
        {
            // Reads the same USER_Standort field that Prepare reads on its own; a missing field
            // yields an empty string.
            string standort = faBeleg.UserDefinedFields.Contains("USER_Standort") ? ConversionHelper.ToString(faBeleg.UserDefinedFields["USER_Standort"].Value) : "";
        
            // No location means article-based mode, so each article's USER_RetrogradBuchen flag
            // decides.
            if(string.IsNullOrWhiteSpace(standort))
                return RetrogradBuchenModus.Artikelbezogen;

            // Hole Standortspezifischen Rückbuchungsmodus
            var standortItem = StandortData.Get(man, standort);
            // A location code without a StandortData record also falls back to article-based mode
            // instead of failing.
            if(standortItem == null)
                return RetrogradBuchenModus.Artikelbezogen;

            // The stored number is cast directly to the enum; a value without a matching member
            // reaches the default branch of IsRetrogradMaterial and yields false.
            return (RetrogradBuchenModus)standortItem.ModusRetrogradBuchen;
        }

        /// <summary>
        /// Hole, ob ein Material rückgebucht werden soll anhane des Artikels / des Standortes
        /// </summary>
        /// <returns></returns>
        public static bool IsRetrogradMaterial(Mandant man, GesamtFm gesamtFm, BelegPosition pos, string standort, RetrogradBuchenModus modus)
        {
            // Starts false, so every path that does not set it, including the default branch and a
            // failed location lookup, reports no retrograde booking.
            bool isRetrogradMaterial = false;
            switch (modus)
            {
                case RetrogradBuchenModus.Artikelbezogen:
                {
                    var abaArtikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, pos.RessourceNummer, true);
                    // Without a USER_RetrogradBuchen field the article counts as Bestand, which
                    // matches none of the values tested below, so the result stays false.
                    RetrogradeMaterialentnahme retrogradeMaterialentnahme = abaArtikel.UserDefinedFields.Contains("USER_RetrogradBuchen")
                        ? (RetrogradeMaterialentnahme)abaArtikel.UserDefinedFields["USER_RetrogradBuchen"].Value.ToInt16()
                        : RetrogradeMaterialentnahme.Bestand;

                    if (retrogradeMaterialentnahme == RetrogradeMaterialentnahme.Keine)
                        return false;  // Kein Material für diesen Artikel retrograd buchen

                    // Which flag values count depends on whether the order is to be closed: with
                    // MitFertigungsauftragBeenden set, Beenden or FertigmeldungUndBeenden qualify,
                    // otherwise Fertigmeldung or FertigmeldungUndBeenden. For example, Beenden
                    // gives true only when the order is being closed.
                    if(gesamtFm.Config.MitFertigungsauftragBeenden)
                        isRetrogradMaterial = retrogradeMaterialentnahme == RetrogradeMaterialentnahme.Beenden || retrogradeMaterialentnahme == RetrogradeMaterialentnahme.FertigmeldungUndBeenden;
                    else
                        isRetrogradMaterial = retrogradeMaterialentnahme == RetrogradeMaterialentnahme.Fertigmeldung || retrogradeMaterialentnahme == RetrogradeMaterialentnahme.FertigmeldungUndBeenden;
                    break;
                }
                case RetrogradBuchenModus.StandortArtikelbezogen:
                {
                    // Hole Standortspezifischen Buchungsmodus des Artikels
                    // Fehlerhandling falls Standortartikel fehlt
                    try
                    {
                        // Tabelle ignoriert den Transaktionsstatus, da sie auch von inputDefinitionen von Standortartikeln aktualisiert wird.
                        string condition = $"Mandant = {man.Id} AND Artikelnummer = {pos.RessourceNummer.ToSqlString()} AND AuspraegungID = {pos.AuspraegungsHandle} AND Standort = {standort.ToSqlString()}";
                        // Matches the article, its Auspraegung handle and the location, then
                        // converts the looked-up value with ToBoolean.
                        isRetrogradMaterial = ((GenericDevice)man.MainDevice).GenericConnection.Lookup.GetValue("IstRetrogradBuchen", "abaStandorteArtikel WITH (ReadUnCommitted)", condition).ToBoolean();
                    }
                    catch (Exception ex)
                    {
                        // Any exception is only logged, so the position keeps the initial false
                        // and the caller skips it.
                        TraceLog.LogError("Fehler beim Abrufen der RetrogradBuchen-Einstellung für Standort '" + standort + "' und Artikel '" + pos.RessourceNummer + "': " + ex.Message);
                    }
                    break;
                }
                case RetrogradBuchenModus.StandortImmerRetrogradBuchen:
                    // In this mode every material position at the location is booked, without any
                    // article lookup.
                    isRetrogradMaterial = true;
                    break;
                default:
                    break;
            }
            return isRetrogradMaterial;
        }

    }

}
