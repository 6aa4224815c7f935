/*
 * Static entry points that run reservation capture steps on the selected positions of a Beleg.
 * Each method fetches the selection from ErfassungsHelper.GetSelectedBelegPositionen and returns
 * early when nothing is selected. It then hands each selected position, or only the first one for
 * the parameter set and the Verursacher update, to the matching ErfassungsHelper or
 * ReservierungsFunctions routine. The ReservierungenErfassungsParameter built from position
 * properties is passed back in by callers to the preparing steps. Every method logs any exception
 * to TraceLog and rethrows it unchanged, so error handling stays with the caller.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Reservierung.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Reservierungen.ReservierungErfassung;
using belnetor.Sage100.Reservierungen.RealTimeData.Helper;

// ReSharper disable once CheckNamespace
namespace belnetor.Sage100.Reservierungen.RealTimeData.ServiceCalls
{
    public static class BelegServiceCalls
    {
        /// <summary>
        /// Reads the capture settings from the GARRITIX properties of the first selected position only;
        /// other selected positions do not affect the result.
        /// </summary>
        public static ReservierungenErfassungsParameter PrepareReservierungenErfassungsParameter(Mandant mandant, Beleg beleg)
        {
            try
            {
                var ret = new ReservierungenErfassungsParameter();
                // When no position is selected, the returned object keeps whatever defaults its
                // constructor sets.
                var posList = ErfassungsHelper.GetSelectedBelegPositionen(beleg);

                if (!posList.Any())
                {
                    return ret;
                }

                //Anzeigen in Wawi-Belegbearbeitung
                // Sichtbar = -1
                // Unsichtbar = 0
                if (posList.FirstOrDefault().GARRITIXProperties.ExistParameter("abaReservierungCheckKundenAnalysen"))
                    ret.CheckKundenAnalysen = ConversionHelper.ToBoolean(posList.FirstOrDefault().GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"]);
                else
                    ret.CheckKundenAnalysen = false;

                // Integer properties go through ConversionHelper.ToBoolean, and an absent property
                // means false, so a position without these entries still yields a usable parameter
                // set.
                if (posList.FirstOrDefault().GARRITIXProperties.ExistParameter("abaReservierungShowReservierungenVorhanden"))
                    ret.ShowReservierungenVorhanden = ConversionHelper.ToBoolean(posList.FirstOrDefault().GARRITIXProperties.IntegerValues["abaReservierungShowReservierungenVorhanden"]);
                else
                    ret.ShowReservierungenVorhanden = false;

                // Sortierung is read from the string values, not the integer values, and falls
                // back to an empty string.
                if (posList.FirstOrDefault().GARRITIXProperties.ExistParameter("abaReservierungSortierung"))
                    ret.Sortierung = ConversionHelper.ToString(posList.FirstOrDefault().GARRITIXProperties.StringValues["abaReservierungSortierung"]);
                else
                    ret.Sortierung = string.Empty;

                return ret;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }            
        }

        public static void PrepareReservierungenErfassungsKey(Mandant mandant, Beleg beleg)
        {
            try
            {
                // The Beleg-level key is handled before the selection check, so it is prepared
                // even when no position is selected.
                ReservierungsFunctions.SetBelegErfassungsKeyIfEmpty(mandant, beleg);
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);
                if (!positionen.Any()) return;
                foreach (var pos in positionen)
                {
                    // Each selected position gets its own key after the Beleg key, in selection
                    // order.
                    ReservierungsFunctions.SetBelegPositionErfassungsKeyIfEmpty(mandant, pos);

                    // Only Baukasten positions have their Stueckliste walked; other positions get
                    // just their own key.
                    if (pos.Stuecklistentyp == Stuecklistentyp.Baukasten)
                    {
                        foreach (BelegStueckliste stueck in pos.Stueckliste)
                            PrepareReservierungenErfassungsKeyStueck(mandant, stueck);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Walks a Stueckliste tree depth first, so nested Baukasten children are handled before
        /// the key of the current node. For a set A containing B, which contains C, keys are set in
        /// the order C, B, A.
        /// </summary>
        private static void PrepareReservierungenErfassungsKeyStueck(Mandant mandant, BelegStueckliste stueck)
        {
            string resErfassungsSchluessel;

            if (stueck.Stuecklistentyp == Stuecklistentyp.Baukasten)
            {
                foreach (BelegStueckliste childStueck in stueck.Stuecklisten)
                {
                    PrepareReservierungenErfassungsKeyStueck(mandant, childStueck);
                }
            }

            ReservierungsFunctions.SetBelegStuecklisteErfassungsKeyIfEmpty(mandant, stueck);
            resErfassungsSchluessel = ReservierungsFunctions.GetBelegStuecklisteErfassungsKey(stueck);
        }

        public static void PrepareAbfPositionInfo(Mandant mandant, Beleg beleg, ReservierungenErfassungsParameter resParameter)
        {
            try
            {
                // The selection is fetched anew in each method, so every step sees it as it stands
                // at the moment of its own call.
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);

                if (!positionen.Any())
                {
                    return;
                }

                // Every selected position is prepared with the same Beleg and the same
                // resParameter.
                foreach (var pos in positionen)
                    ErfassungsHelper.PrepareAbfPositionInfo(mandant, beleg, pos, resParameter);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static void PrepareAbfPositionStuecklisteInfo(Mandant mandant, Beleg beleg, ReservierungenErfassungsParameter resParameter)
        {
            try
            {
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);

                if (!positionen.Any())
                {
                    return;
                }

                foreach (var pos in positionen)
                    ErfassungsHelper.PrepareAbfPositionStuecklisteInfo(mandant, beleg, pos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Daten für die Reservierungsanfrage vorbereiten
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        /// <param name="resParameter"></param>
        /// <param name="reservierungErfassungModus"></param>
        public static void PrepareReservierungenInfoAbf(Mandant mandant, Beleg beleg, ReservierungenErfassungsParameter resParameter, Integration.Reservierung.Const.Enums.ReservierungErfassungModus reservierungErfassungModus)
        {
            try
            {
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);
                if (!positionen.Any()) return;
                // The same capture mode is applied to every selected position.
                foreach (var pos in positionen)
                    ErfassungsHelper.PrepareAbfPositionReservierungenInfo(mandant, beleg, pos, resParameter, reservierungErfassungModus);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Daten für die Reservierungsanfrage der Stückliste vorbereiten
        /// </summary>
        /// <param name = "mandant"></param>
        /// <param name = "beleg"></param>
        /// <param name = "resParameter"></param>
        public static void PrepareReservierungenInfoAbfStueck(Mandant mandant, Beleg beleg, ReservierungenErfassungsParameter resParameter)
        {
            try
            {
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);
                if (!positionen.Any()) return;
                foreach (var pos in positionen)
                    ErfassungsHelper.PrepareReservierungenInfoStueckliste(mandant, beleg, pos, resParameter);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Positions are processed in selection order. An exception from one position is logged and
        /// rethrown, which stops the remaining positions.
        /// </summary>
        public static void ExecuteReservierungenAbf(Mandant mandant, Beleg beleg)
        {
            try
            {
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);
                if (!positionen.Any()) return;
                foreach (var pos in positionen)
                    ErfassungsHelper.ExecuteReservierungenAbfBelegPosition(mandant, beleg, pos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reservierungen nach Position holen, wenn Stückreservierung vorhanden ist
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        public static void StueckReservierungInfoToPosReservierungInfo(Mandant mandant, Beleg beleg)
        {
            try
            {
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);
                if (!positionen.Any()) return;
                foreach (var pos in positionen)
                    ErfassungsHelper.StueckReservierungInfoToPosReservierungInfo(mandant, beleg, pos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Speichern oder Verwerfen eines Belegs
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        public static void AfterBelegVerwerfen(Mandant mandant, Beleg beleg)
        {
            try
            {
                // Works on the whole Beleg rather than on the selection, so it runs even when
                // nothing is selected.
                ErfassungsHelper.AfterBelegVerwerfen(mandant, beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Bei Erfassen von Änderungen in der Mengeneinheit, Menge, ... muss die Reservierung angepasst werden
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        public static void ReservierungenInfoVerursacherAktualisieren(Mandant mandant, Beleg beleg)
        {
            try
            {
                var positionen = ErfassungsHelper.GetSelectedBelegPositionen(beleg);
                if (!positionen.Any()) return;
                // Unlike the other steps, only the first selected position is updated; further
                // selected positions are left as they are.
                ErfassungsHelper.ReservierungenInfoVerursacherAktualisieren(mandant, positionen.FirstOrDefault());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
