/*
 * Static handlers that run document-editing steps for proxy service calls, each taking a call
 * context that supplies the company (Mandant), the current document (Beleg) and named parameters.
 * Most handlers work on the document's selected line and pass results back to the calling dialog
 * or menu by writing keyed values into that line's GARRITIXProperties bag, which later handlers
 * read again. DialogVerfuegbarkeitPrepare fills the bag the availability dialog shows, and
 * DialogVerfuegbarkeitUebernahme later reads the date chosen there. ValidateLieferterminCheck sets
 * a document flag that ValidateLieferterminPrepare consumes once. Every handler logs any exception
 * to TraceLog and rethrows it.
 */
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using static belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.UI;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.ServiceCalls
{
    /// <summary>
    /// The class holds no fields; all state shared between handlers lives on the document, its
    /// lines and their property bags, so handler order is set only by the caller.
    /// </summary>
    internal static class BelegServiceCalls
    {
        /// <summary>
        /// Lieferscheinverschiebung durchführen
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void LieferterminVerschiebung(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                // A new manager is built on each call with a fresh Message and the InArbeit
                // status; the macro in this document uses the Execute status and calls Execute per
                // BelID, whereas this handler only refreshes the document passed in.
                var lieferscheinVerschiebungManager = new VerfuegbarkeitLieferterminVerschiebungManager(belegProxyServiceCall.Mandant, new Message())
                {
                    LieferscheinVerschiebungStatus = LieferscheinVerschiebungStatus.InArbeit
                };

                lieferscheinVerschiebungManager.RefreshBeleg(belegProxyServiceCall.Beleg);
            }
            catch (Exception ex)
            {
                // Logging and then using a bare throw keeps the original exception and stack trace
                // for the caller; every handler in this class ends with this same pair.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Liefertermin übernehmen
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void LieferterminUebernehmenBelnetor(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                // The whole job is delegated to the helper, which gets the company and the current
                // document; nothing else is read or written here.
                belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers.BelegHelper.LieferterminUebernehmen(belegProxyServiceCall.Mandant, belegProxyServiceCall.Beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Liefertermin vom Beleg bzw. von den Positionen mit OCDate redundant halten.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void ChangeFixtermin(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                // First throws InvalidOperationException when no parameter is named
                // FunctionCallParameter3; that is logged and rethrown like any other failure, so
                // the caller must always send it.
                var parm3 = belegProxyServiceCall.NamedParameters.First(p => p.Name == "FunctionCallParameter3").Value;

                // The parameter value is an expression string from which GetParameter picks out
                // Fixtermin; a missing or blank Fixtermin skips the refresh, but Calculate below
                // still runs.
                if (!string.IsNullOrWhiteSpace(Renlarex.Core.Tools.Expression.GetParameter(parm3, "Fixtermin")))
                {
                    // GetParameter is called a second time for the same key to get the text that
                    // ToDateTime then converts.
                    var fixtermin = Renlarex.Core.Tools.ConversionHelper.ToDateTime(Renlarex.Core.Tools.Expression.GetParameter(parm3, "Fixtermin"));

                    // Only this branch passes the company along with the parsed date to
                    // RefreshFixtermin.
                    belegProxyServiceCall.Beleg.RefreshFixtermin(belegProxyServiceCall.Mandant, fixtermin);
                }

                // Calculate(true) runs on both paths, so the document is recalculated even when no
                // fixed date was given.
                belegProxyServiceCall.Beleg.Calculate(true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Ocdatum vom Beleg bzw. von den Positionen mit Liefertermin redundant halten.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void ChangeOCDate(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                // The OC date is refreshed first so that the following Calculate works on the
                // updated dates.
                belegProxyServiceCall.Beleg.RefreshOCDate();
                belegProxyServiceCall.Beleg.Calculate(true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Copies each article or production line's Liefertermin into its USER_OCDate user field;
        /// lines of any other type keep their value, and unlike ChangeOCDate no recalculation
        /// follows.
        /// </summary>
        internal static void LieferterminFixieren(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var beleg = belegProxyServiceCall.Beleg;
                beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel || p.Positionstyp == Positionstyp.Fertigung).ForEach(pos =>
                    pos.UserProperties["USER_OCDate"].Value = pos.Liefertermin);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// MenuItemValidate für Verfügbarkeitsprüfung ausführen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitValidate(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                // With no selected line the handler returns at once and writes no flag, so
                // BelnetorDialogVerfuegbarkeitValidate keeps whatever an earlier call left there.
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                // Here isManual starts as true, while the other dialog handlers start with false;
                // only a stored BelnetorVerfuegbarkeitIstManuell value other than -1 switches it
                // off.
                var isManual = true;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    isManual = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;

                BelegCheckMode? belegCheckMode = null;

                // The check mode is Verfuegbarkeit only when the line carries
                // BelnetorVerfuegbarkeitCheckAfterTransform equal to -1; otherwise null is passed
                // to the UI object.
                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitCheckAfterTransform"))
                {
                    if (position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitCheckAfterTransform"] == -1)
                        belegCheckMode = BelegCheckMode.Verfuegbarkeit;
                }

                var ui = new VerfuegbarkeitUi(belegProxyServiceCall.Mandant, position, isManual, belegCheckMode);

                // The result of ValidateVerfuegbarkeitBestandMenge is negated before ToInt16, so
                // the stored flag marks a failed validation rather than a passed one.
                position.GARRITIXProperties.ShortValues["BelnetorDialogVerfuegbarkeitValidate"] = (!ui.ValidateVerfuegbarkeitBestandMenge(position, true)).ToInt16();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// MenuItemValidate für Recalc Menge Verpackung ausführen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void RecalcMengeVerpackung(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var mandant = belegProxyServiceCall.Mandant;

                var beleg = belegProxyServiceCall.Beleg;

                var position = beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                position.RecalcMenge(mandant, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        /// <summary>
        /// SV320273 Ausbuchungsstatus kann erst bei der Ausbuchung der Lieferung überprüft werden. Siehe auch task 156760.
        /// </summary>
        /// <param name="belegProxyServiceCall"></param>
        /// <exception cref="Exception"></exception>
        internal static void ValidateLieferterminCheck(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var mandant = belegProxyServiceCall.Mandant;

                var beleg = belegProxyServiceCall.Beleg;

                // Both document flags are cleared before validating, so state from an earlier run
                // cannot carry over into this one.
                beleg.SetBelegChangeLieferterminToLastPos(false);

                beleg.SetBelegMenuValidateLieferterminFlag(false);

                // When ValidateLiefertermin returns true the handler ends with the menu flag left
                // false; only a failed check reaches the next line, which sets the flag that
                // ValidateLieferterminPrepare looks for.
                if(BasicFunctions.ValidateLiefertermin(mandant, beleg)) return;

                beleg.SetBelegMenuValidateLieferterminFlag(true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Consumes the flag set by ValidateLieferterminCheck: when it is set, the document's
        /// delivery date is refreshed once with ChangeLieferterminToLastPos switched on.
        /// </summary>
        internal static void ValidateLieferterminPrepare(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var mandant = belegProxyServiceCall.Mandant;

                var beleg = belegProxyServiceCall.Beleg;

                // With the flag false the handler does nothing, so calling it without a preceding
                // failed check changes no data.
                if (beleg.GetBelegMenuValidateLieferterminFlag())
                {
                    // ChangeLieferterminToLastPos is true only around the RefreshLiefertermin call
                    // and reset right after; if RefreshLiefertermin throws, both resets are
                    // skipped and both flags stay true.
                    beleg.SetBelegChangeLieferterminToLastPos(true);

                    beleg.RefreshLiefertermin(mandant);

                    beleg.SetBelegChangeLieferterminToLastPos(false);

                    // Clearing the menu flag makes the refresh happen once per failed check; a
                    // second call finds the flag false and returns.
                    beleg.SetBelegMenuValidateLieferterminFlag(false);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Post Event
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitPrepare(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                // Each of the three guards (no selected line, no account, no article) returns
                // before any property is written, so the dialog then sees values left by an
                // earlier call.
                if (position == null)
                    return;

                // The customer account is looked up from the document's A0Konto and the company
                // id; its USER_Nachlieferung field is read further down.
                var kontokorrent = belegProxyServiceCall.Mandant.MainDevice.Entities.Kontokorrent.GetItem(belegProxyServiceCall.Beleg.A0Konto, belegProxyServiceCall.Mandant.Id);

                if (kontokorrent == null)
                    return;

                var artikel = position.ArtikelItem(belegProxyServiceCall.Mandant);

                if (artikel == null)
                    return;

                // The article number, variant handle, matchcode and base quantity are copied into
                // the bag so the dialog can show them without reading the line itself.
                position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitArtikelnummer"] = position.Artikelnummer;

                position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitAuspraegungID"] = position.AuspraegungsHandle;

                position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitMatchcode"] = position.Matchcode;

                position.GARRITIXProperties.DecimalValues["BelnetorVerfuegbarkeitMenge"] = position.MengeBasis;

                //Liefertermin
                position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLiefertermin"] = position.Liefertermin.ToString(false);

                // The selected date is reset to empty on every prepare; the dialog is expected to
                // fill it, and DialogVerfuegbarkeitUebernahme parses it back into a date.
                position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLieferterminSelected"] = string.Empty;

                // The customer's and then the article's USER_Nachlieferung values are stored as
                // two separate short flags, so the dialog gets both settings side by side.
                position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitNachlieferungKunde"] = kontokorrent.UserDefinedFields["USER_Nachlieferung"].Value.ToInt16();

                position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitNachlieferungArtikel"] = artikel.UserDefinedFields["USER_Nachlieferung"].Value.ToInt16();

                // isManual is read the same way in all dialog handlers: true only when the stored
                // short equals -1.
                var isManual = false;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    isManual = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;

                BelegCheckMode? belegCheckMode = null;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitCheckAfterTransform"))
                {
                    if (position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitCheckAfterTransform"] == -1)
                        belegCheckMode = BelegCheckMode.Verfuegbarkeit;
                }

                // The UI object is built from the same company, line, manual flag and check mode,
                // so the info text, cut-off data and stock list below all come from one setup.
                var ui = new VerfuegbarkeitUi(belegProxyServiceCall.Mandant, position, isManual, belegCheckMode);

                // ConversionHelper.ToString turns the result of Infotext into the string stored as
                // the header text.
                position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextHeader"] = ConversionHelper.ToString(ui.Infotext(position));

                // Whether the line is an order article and whether it is a production article are
                // stored as two separate short flags for the dialog.
                position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"] = VerfuegbarkeitUi.Bestellartikel(position).ToInt16();
                position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"] = VerfuegbarkeitUi.Fertigungsartikel(position).ToInt16();

                //Annahmeschluss und frühest mögliche Lieferung
                var data = ui.AnnahmeschlussData(position);

                // When AnnahmeschlussData returns null the text is set to empty, so a cut-off
                // message from an earlier line is not left showing; otherwise the date is
                // formatted with the culture's short date pattern "d".
                if (data != null)
                    position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextAnnahmeschluss"] = "Frühest mögliche Lieferung bei Bestellung / Produktion des Artikels ab: " + data.Datum.ToString("d");
                else
                    position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextAnnahmeschluss"] = string.Empty;

                //Bestand
                position.GARRITIXProperties.ObjectValues["BelnetorVerfuegbarkeitBelegPosInfo"] = ui.ShowVerfuegbarkeitBestand(position);

                // The quantity to reduce starts as the line's full base quantity, e.g. a line with
                // MengeBasis 12 stores 12 here.
                position.GARRITIXProperties.DecimalValues["belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"] = position.MengeBasis;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Liefertermin setzen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitUebernahme(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                // The date chosen in the dialog is read back from the string that
                // DialogVerfuegbarkeitPrepare cleared and the dialog filled in.
                var lieferterminSelected = position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLieferterminSelected"].ToDateTime();

                var isManual = false;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    isManual = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;

                BelegCheckMode? belegCheckMode = null;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitCheckAfterTransform"))
                {
                    if (position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitCheckAfterTransform"] == -1)
                        belegCheckMode = BelegCheckMode.Verfuegbarkeit;
                }

                // The UI object is built with the same manual flag and check mode rules as in
                // DialogVerfuegbarkeitPrepare, so the stock list below is built the same way as
                // the one shown in the dialog.
                var ui = new VerfuegbarkeitUi(belegProxyServiceCall.Mandant, position, isManual, belegCheckMode);

                //Bestand
                var bestand = ui.ShowVerfuegbarkeitBestand(position).FirstOrDefault(p => p.Datum == lieferterminSelected);

                ui.RefreshBelegPosition(position, bestand);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Menge in Nullmenge setzen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitNullmenge(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                var isManual = false;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    isManual = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;

                // Unlike the prepare and takeover handlers, no check mode is passed here.
                var ui = new VerfuegbarkeitUi(belegProxyServiceCall.Mandant, position, isManual);

                ui.SetNullmenge(position);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Cancel value
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitGetCancelValue(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var mandant = belegProxyServiceCall.Mandant;

                var beleg = belegProxyServiceCall.Beleg;

                var position = beleg.GetSelectedBelegPosition(); 
                if (position == null) return;

                // The check setting comes from the user properties of the document type, not from
                // the line, so every line of one document type gets the same value.
                var pruefeVerfuegbarkeitPosEingabe = beleg.Belegart.UserProperties(mandant)
                    .GetPruefungVerfuegbarkeitFromPruefeVerfuegbarkeitPosEingabe();

                switch (pruefeVerfuegbarkeitPosEingabe)
                {
                    case PruefungVerfuegbarkeit.PruefeVerfuegbarkeit:
                        //wie Eingabeschabellone
                        break;
                    case PruefungVerfuegbarkeit.KeineVerfuegbarkeitNachliefertermin:
                        //full anzeigend
                        break;
                    case PruefungVerfuegbarkeit.KeineVerfuegbarkeitAufKompletteAnzahlAbgerundetNachliefertermin:
                        //dann abgerundet auf die volle Zahl
                        break;
                    case PruefungVerfuegbarkeit.KeineVerfuegbarkeitNachlieferterminJahrweit:
                        //full anzeigend
                        break;
                    case PruefungVerfuegbarkeit.KeineVerfuegbarkeitAufKompletteAnzahlAbgerundetNachlieferterminJahrweit:
                        //dann abgerundet auf die volle Zahl
                        break;
                }

                //Recalc
                position.ClearBedarfsdeckerRequest();

                // The pending cover request is cleared first, then the numeric value of the check
                // setting enum, cast to short, is stored as the dialog's cancel value.
                position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitDialogCancelValue"] = (short)pruefeVerfuegbarkeitPosEingabe;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Position löschen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitDeletePosition(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                var isManual = false;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    isManual = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;

                // The UI object gets only the company, line and manual flag; the deletion itself
                // is left to DeleteBelegPosition.
                var ui = new VerfuegbarkeitUi(belegProxyServiceCall.Mandant, position, isManual);

                ui.DeleteBelegPosition(position);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Position standard Liefertermin setzen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitSetStandardLiefertermin(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                // The helper's boolean result is stored as -1 when the default date was set and 0
                // otherwise, the same -1 convention the other handlers use when they read flags.
                if (belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers.BelegHelper.SetBelegPositionLieferterminDefault(belegProxyServiceCall.Mandant, position))
                    position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitSetStandardLiefertermin"] = -1;
                else
                    position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitSetStandardLiefertermin"] = 0;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Bedarfsdecker neu anlegen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitCreateBedarfsdecker(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var position = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (position == null)
                    return;

                var isManual = false;

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    isManual = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;

                // Heute is used when the line has no BelnetorVerfuegbarkeitBedarfsdeckerModus
                // entry; a stored integer is cast to the enum without a range check, so any number
                // passes through.
                var modus = BedarfsdeckerModus.Heute;       //default

                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBedarfsdeckerModus"))
                    modus = (BedarfsdeckerModus)position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerModus"];

                // The cover is created for the selected line with the chosen mode, using a UI
                // object built from the company, line and manual flag.
                var ui = new VerfuegbarkeitUi(belegProxyServiceCall.Mandant, position, isManual);

                ui.CreateBedarfsdecker(position, modus, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Verfügbarkeitsdialog Zeilenmarkierung auf die nächste Zeile springen lassen.
        /// </summary>
        /// <param name="belegProxyServiceCall">Request Parameter</param>
        internal static void DialogVerfuegbarkeitNextSelectedPosition(GarritixContextBelegProxyServiceCall belegProxyServiceCall)
        {
            try
            {
                var pos = belegProxyServiceCall.Beleg.GetSelectedBelegPosition();

                if (pos == null)
                    return;

                // The current line is unmarked before the search, so if no later article line
                // exists the handler returns with no line marked at all.
                pos.Bag.ShortValues["IsSelected"] = (short)0;

                // The next line is the first item line after the current one in enumeration order.
                // Only item lines are considered.
                var position = belegProxyServiceCall.Beleg.Positionen.SkipWhile(p => p != pos).Skip(1).FirstOrDefault(p => p.Positionstyp == Positionstyp.Artikel);

                // Example: lines A (article, selected), T (text), B (article) give SkipWhile to A,
                // Skip(1) to T, and FirstOrDefault picks B; if A were the last article line,
                // position is null and nothing gets marked.
                if (position == null)
                    return;

                // The new line is marked with -1, the same value the flags in this class use for
                // true.
                position.Bag.ShortValues["IsSelected"] = (short)-1;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
