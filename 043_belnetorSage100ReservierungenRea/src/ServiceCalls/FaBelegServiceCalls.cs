/*
 * Static entry points for reservation steps on faBeleg documents. Most steps act only on the
 * single position from ErfassungsHelperPps.GetSelectedBelegPosition. They return early when that
 * position is null or its RessourceTyp is not "MA". The two load methods instead go over every
 * "MA" position. They fetch all reservations of the document once through
 * ReservierungDataPpsFa.Load and assign each one to a position whose BelegPositionsHandle equals
 * its BelPosId. Exceptions are logged to TraceLog and rethrown.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Reservierungen.RealTimeData.Helper;
using belnetor.Sage100.Reservierungen.ReservierungErfassung;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

// ReSharper disable once CheckNamespace
namespace belnetor.Sage100.Reservierungen.RealTimeData.ServiceCalls
{
	public static class FaBelegServiceCalls
	{
        public static ReservierungenErfassungsParameter PrepareReservierungenErfassungsParameter(Mandant mandant, Beleg beleg)
        {
            try
            {
                var ret = new ReservierungenErfassungsParameter();
                var pos = ErfassungsHelperPps.GetSelectedBelegPosition(beleg);

                // Only one position is read, and its RessourceTyp is not checked here, so a
                // non-"MA" selection still yields a parameter set. With no selection, the
                // constructor defaults are returned.
                if (pos == null)
                {
                    return ret;
                }

                //Anzeigen in Wawi-Belegbearbeitung
                // Sichtbar = -1
                // Unsichtbar = 0
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungCheckKundenAnalysen"))
                    ret.CheckKundenAnalysen = ConversionHelper.ToBoolean(pos.GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"]);
                else
                    ret.CheckKundenAnalysen = false;

                if (pos.GARRITIXProperties.ExistParameter("abaReservierungShowReservierungenVorhanden"))
                    ret.ShowReservierungenVorhanden = ConversionHelper.ToBoolean(pos.GARRITIXProperties.IntegerValues["abaReservierungShowReservierungenVorhanden"]);
                else
                    ret.ShowReservierungenVorhanden = false;

                if (pos.GARRITIXProperties.ExistParameter("abaReservierungSortierung"))
                    ret.Sortierung = ConversionHelper.ToString(pos.GARRITIXProperties.StringValues["abaReservierungSortierung"]);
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

		public static void PrepareReservierungenErfassungsKey(Mandant mandant, Beleg faBeleg)
		{
			try
			{
                var pos = ErfassungsHelperPps.GetSelectedBelegPosition(faBeleg);
                if (pos == null)
                {
                    return;
                }
                // A non-"MA" position leaves both keys untouched. Unlike the Beleg variant, the
                // document key is also skipped when no position is selected.
                if (pos.RessourceTyp != "MA") return;

                // The document key is handled first, then the key of the selected position.
                ReservierungsFunctions.SetFaBelegErfassungsKeyIfEmpty(mandant, faBeleg);
                ReservierungsFunctions.SetFaBelegPositionErfassungsKeyIfEmpty(mandant, pos);
            }
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
    
        /// <summary>
        /// Bei Laden von PPS-Auftrag Reservierungen holen und setzen
        /// </summary>
        /// <param name="man"></param>
        /// <param name="faBeleg"></param>
        public static void FertigungsbelegProxyAfterLoad(Mandant man, Beleg faBeleg)
        {
            try
            {
                // All reservations of the document are loaded in one call and filtered per
                // position below, so the matching work grows with positions times reservations.
                ReservierungenList reservierungen = ReservierungDataPpsFa.Load(man, faBeleg);
                foreach (var faPos in faBeleg.Positionen.Where(p => p.RessourceTyp == "MA"))
                {
                    ReservierungenList resForPos = new ReservierungenList();
                    foreach (var res in reservierungen)
                    {
                        // A reservation is assigned only when its BelPosId equals the position's
                        // BelegPositionsHandle. Reservations of non-"MA" positions or of unmatched
                        // handles end up in no list.
                        if (res.BelPosId == faPos.BelegPositionsHandle)
                            resForPos.Add(res);
                    }

                    // The same list is stored twice, once without and once with the third argument
                    // set to true. A position with no matching reservation gets an empty list both
                    // times.
                    ReservierungsFunctions.SetReservierungenPps(faPos, resForPos);
                    ReservierungsFunctions.SetReservierungenPps(faPos, resForPos, true);

                    // Lagerplatz-Kurzbezeichnung setzen
                    var resInfoAll = ReservierungInfoDataPps.Get(man, faBeleg, faPos) ?? new ReservierungenInfoList();
                    // A null info result has already been replaced by an empty list, so this loop
                    // and the final set call always receive a list.
                    resInfoAll.ForEach(p =>
                    {
                        // PlatzID 0 leaves Kurzbezeichnung as it was. A nonzero ID that finds no
                        // Lagerplatz for this Mandant clears it to an empty string.
                        if (p.PlatzID != 0)
                        {
                            var platz = man.MainDevice.Entities.Lagerplaetze.GetItem(p.PlatzID, man.Id);
                            if (platz != null)
                                p.Kurzbezeichnung = platz.KurzbezeichnungValue;
                            else
                                p.Kurzbezeichnung = string.Empty;
                        }
                    });
                    ReservierungsFunctions.SetReservierungenInfoPps(faPos, resInfoAll);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Bei Laden von PPS-Auftrag Reservierungen holen und setzen
        /// </summary>
        /// <param name="man"></param>
        /// <param name="faBeleg"></param>
        public static void FertigungsbelegLoad(Mandant man, Beleg faBeleg)
        {
            try
            {
                // Same per-position distribution as in FertigungsbelegProxyAfterLoad, but without
                // loading the reservation info or the Lagerplatz short names.
                ReservierungenList reservierungen = ReservierungDataPpsFa.Load(man, faBeleg);
                foreach (var faPos in faBeleg.Positionen.Where(p => p.RessourceTyp == "MA"))
                {
                    ReservierungenList resForPos = new ReservierungenList();
                    foreach (var res in reservierungen)
                    {
                        if (res.BelPosId == faPos.BelegPositionsHandle)
                            resForPos.Add(res);
                    }

                    ReservierungsFunctions.SetReservierungenPps(faPos, resForPos);
                    ReservierungsFunctions.SetReservierungenPps(faPos, resForPos, true);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Daten für die Reservierungen anfragen vorbereiten
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="faBeleg"></param>
        public static void PrepareReservierungenInfoPps(Mandant mandant, Beleg faBeleg, ReservierungenErfassungsParameter resParameter)
        {
            try
            {
                var pos = ErfassungsHelperPps.GetSelectedBelegPosition(faBeleg);
                if (pos == null)
                {
                    return;
                }
                if (pos.RessourceTyp != "MA") return;

                // Anzulegende Reservierungen holen
                ErfassungsHelperPps.PreprareReservierungenInfoFaBelegPosition(mandant, faBeleg, pos, resParameter);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

	    public static void PreparePpsPosition(Mandant mandant, Beleg faBeleg, ReservierungenErfassungsParameter resParameter)
	    {
		    try
		    {
			    var pos = ErfassungsHelperPps.GetSelectedBelegPosition(faBeleg);
			    if (pos == null)
			    {
				    return;
			    }
			    if (pos.RessourceTyp != "MA") return;
			    // Delegates only for a selected "MA" position; any other selection is ignored
			    // without error.
			    ErfassungsHelperPps.PreparePpsPosition(mandant, faBeleg, pos, resParameter);
		    }
		    catch (Exception ex)
		    {
			    TraceLog.LogException(ex);
			    throw;
		    }
	    }

	    /// <summary>
        /// Anfrage an die Reservierungen senden und im Beleg setzen
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="faBeleg"></param>
        public static void ExecuteReservierungenPps(Mandant mandant, Beleg faBeleg)
        {
            try
            {
                var pos = ErfassungsHelperPps.GetSelectedBelegPosition(faBeleg);
                if (pos == null)
                {
                    return;
                }
                if (pos.RessourceTyp != "MA") return;

                ErfassungsHelperPps.ExecuteReservierungenFaBelegPosition(mandant, faBeleg, pos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static void AfterBelegVerwerfen(Mandant mandant, Beleg beleg)
        {
            try
            {
                // Acts on the whole document, with no selection or RessourceTyp check.
                ErfassungsHelperPps.AfterBelegVerwerfen(mandant, beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static void ReservierungenInfoVerursacherAktualisieren(Mandant mandant, Beleg beleg)
        {
            try
            {
                var pos = ErfassungsHelperPps.GetSelectedBelegPosition(beleg);
                if (pos == null)
                {
                    return;
                }
                if (pos.RessourceTyp != "MA") return;
                // Single-position form of the Verursacher update; a selected non-"MA" position is
                // not updated.
                ErfassungsHelperPps.ReservierungenInfoVerursacherAktualisieren(mandant, pos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
