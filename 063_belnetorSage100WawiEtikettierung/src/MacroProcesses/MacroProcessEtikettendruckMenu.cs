/*
 * Handles calls from a label-print menu form and sends back which options and controls should be
 * set or visible. Execute reads "_Methode" and hands the call to ValidateForm or
 * MenuEtikettendruckValidate; any other value returns the parameters unchanged.
 * MenuEtikettendruckValidate copies flags from the parameters into instance fields and picks a
 * handler by "_ChangedField". Each handler changes those fields, mostly through
 * ValidateArtikelgruppe and ValidateArtikelnummerIntern, and the one-argument
 * FillValidateReturnParameters writes every field back as a "TRUE" or "FALSE" string. ValidateForm
 * works only on local values and reports through the four-argument overload. Errors go back
 * through the cancel and cancelMessage ref arguments, not through exceptions.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;
using ArtikelData = belnetor.Sage100.Wawi.Etikettierung.Data.ArtikelData;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    /// <summary>
    /// Built on MacroProcessBase by overriding Name, Prepare and Execute. The private fields hold
    /// the form state while one Execute call runs, so the handlers share it without passing it
    /// around.
    /// </summary>
    public class MacroProcessEtikettendruckMenu : MacroProcessBase
    {
        /// <summary>
        /// Value of "_Methode" from the latest Execute call; used only to pick the handler and for
        /// the trace line.
        /// </summary>
        private string _method;
        /// <summary>
        /// Set by MenuEtikettendruckValidate and written back unchanged to "_ChangedField" by the
        /// one-argument FillValidateReturnParameters.
        /// </summary>
        private string _changedField;
        /// <summary>
        /// This flag and the next one are read from parameters of the same name with a leading
        /// underscore. Each of the five "_mdee" flags after them is never read from the parameters,
        /// so it starts false in Execute and is true only if a handler sets it.
        /// </summary>
        private bool _chargeSerienNrVisible;
        private bool _freieChargeSerienNrVisible;
        private bool _mdeeChargenAuswahlVisible;
        private bool _mdeeFreieChargeneingabeVisible;
        private bool _mdeeSerienNrAuswahlVisible;
        private bool _mdeeFreieSerienNreingabeVisible;
        private bool _mdeeVariantenAuswahlVisible;
        /// <summary>
        /// Both flags are forced to true in MenuEtikettendruckValidate. A handler can clear them,
        /// and the result goes back as "_RefreshDataService" and "_RecalcDataService".
        /// </summary>
        private bool _refreshDataService;
        private bool _recalcDataService;
        /// <summary>
        /// These three flags hold the form's checkbox state. They are read from "_NurGrundartikel",
        /// "_ChargeSerienNrDrucken" and "_FreieChargeSerienNrEingabe", changed by the handlers, and
        /// written back under the same names.
        /// </summary>
        private bool _nurGrundartikel;
        private bool _chargeSerienNrDrucken;
        private bool _freieChargeSerienNr;

        #region Abstract Processes and Constructor

        /// <summary>
        /// Returns a fixed string that matches the prefix used in every trace message of this
        /// class.
        /// </summary>
        protected override string Name
        {
            get
            {
                return "MacroProcessEtikettendruckMenu";
            }
        }

        /// <summary>
        /// Nothing has to be set up before Execute, so the override is empty.
        /// </summary>
        protected override void Prepare()
        {
        }

        /// <summary>
        /// Resets the visibility fields, dispatches by method name, and turns any exception from a
        /// handler into a cancelled result.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN MacroProcessEtikettendruckMenu Execute");

            // The reset stops values left by an earlier call on the same instance from carrying
            // over. _nurGrundartikel, _chargeSerienNrDrucken and the refresh/recalc flags are not
            // reset here, because MenuEtikettendruckValidate reads or sets them anyway.
            _freieChargeSerienNr = false;
            // Both "Visible" flags start true, but MenuEtikettendruckValidate overwrites them at
            // once from the parameters. Only ValidateForm leaves them untouched, and it doesn't
            // write them back.
            _chargeSerienNrVisible = true;
            _freieChargeSerienNrVisible = true;
            _mdeeChargenAuswahlVisible = false;
            _mdeeFreieChargeneingabeVisible = false;
            _mdeeSerienNrAuswahlVisible = false;
            _mdeeFreieSerienNreingabeVisible = false;
            _mdeeVariantenAuswahlVisible = false;

            try
            {
                _method = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);

                TraceLog.LogVerbose("CALL MacroProcessEtikettendruckMenu Execute::_Method:=" + _method);

                // A method name that matches neither case returns the parameters as they came,
                // with cancel left as the caller passed it.
                switch (_method)
                {
                    case "ValidateForm":
                        parameters = ValidateForm(parameters, ref cancel, ref cancelMessage);
                        break;
                    case "MenuEtikettendruckValidate":
                        parameters = MenuEtikettendruckValidate(parameters, ref cancel, ref cancelMessage);
                        break;
                }

                return parameters;
            }
            catch (Exception ex)
            {
                // The handlers log and rethrow. This catch stops the exception here and passes its
                // message to the caller as a cancel reason, so the caller never sees the exception
                // itself.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Decides, for a single article with no group range, whether labels print with Charge,
        /// SerienNr or Varianten. It uses local values only, and the result goes out through the
        /// four-argument FillValidateReturnParameters.
        /// </summary>
        private NamedParameters ValidateForm(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN MacroProcessEtikettendruckMenu ValidateArtikelChargenSerienNrDruck");

            try
            {
                var artikelnummerVon = ConversionHelper.ToString(parameters.TryGetItem("ArtikelnummerVon").Value);
                var artikelnummerBis = ConversionHelper.ToString(parameters.TryGetItem("ArtikelnummerBis").Value);
                var artikelgruppeVon = ConversionHelper.ToString(parameters.TryGetItem("ArtikelgruppeVon").Value);
                var artikelgruppeBis = ConversionHelper.ToString(parameters.TryGetItem("ArtikelgruppeBis").Value);
                var nurGrundartikel = ConversionHelper.ToBoolean(parameters.TryGetItem("NurGrundartikel").Value);
                var chargeSerienNrDrucken = ConversionHelper.ToBoolean(parameters.TryGetItem("ChargeSerienNrDrucken").Value);
                var druckCharge = ConversionHelper.ToBoolean(parameters.TryGetItem("_DruckCharge").Value);
                var druckSerienNr = ConversionHelper.ToBoolean(parameters.TryGetItem("_DruckSerienNr").Value);
                var druckVarianten = ConversionHelper.ToBoolean(parameters.TryGetItem("_DruckVarianten").Value);

                string changedField = ConversionHelper.ToString(parameters.TryGetItem("_ChangedField").Value);

                // The incoming print flags are discarded, so the three results are always worked
                // out again from the article record and never taken from the form.
                druckVarianten = false;
                druckCharge = false;
                druckSerienNr = false;

                // If either group bound is filled, or if artikelnummerVon is blank, nothing is
                // looked up. The call then falls to the end and returns all three flags false,
                // with cancel unchanged.
                if (string.IsNullOrWhiteSpace(artikelgruppeVon) && string.IsNullOrWhiteSpace(artikelgruppeBis))
                {
                    if (!string.IsNullOrWhiteSpace(artikelnummerVon))
                    {
                        // The article is looked up by artikelnummerVon before the range check, so
                        // the record exists for the checks below.
                        var artikelItem = base.Mandant.MainDevice.Entities.Artikel.GetItem(artikelnummerVon, Mandant.Id);


                        // This is an exact, case-sensitive comparison, unlike
                        // ValidateArtikelnummerIntern, which uppercases both values. For example,
                        // "A1" to "a1" counts as a range here and cancels with an empty message,
                        // writing ChargeSerienNrDrucken as "FALSE".
                        if (artikelnummerVon != artikelnummerBis)
                        {
                            cancel = true;
                            cancelMessage = "";
                            return FillValidateReturnParameters(parameters, druckCharge, druckSerienNr, druckVarianten);
                        }

                        // When only the base article is not chosen, Charge/SerienNr printing is
                        // switched off. Varianten printing is chosen only if the article's
                        // VarianteValue is not blank.
                        if (!(nurGrundartikel))
                        {
                            chargeSerienNrDrucken = false;
                            druckCharge = false;
                            druckSerienNr = false;

                            if (!string.IsNullOrWhiteSpace(artikelItem.VarianteValue))
                            {
                                druckVarianten = true;
                            }
                        }

                        // Charge and SerienNr are checked only when Varianten printing was not
                        // chosen, so the two modes never come back true together. For example,
                        // with nurGrundartikel true, printing requested, ChargenpflichtValue 2 and
                        // NachweispflichtValue 0, the result is _DruckCharge "TRUE",
                        // _DruckSerienNr "FALSE" and ChargeSerienNrDrucken "TRUE".
                        if (!(druckVarianten))                        
                        {
                            if (chargeSerienNrDrucken)
                            {
                                // Printing needs a value of 1 or more, matching the menu fields,
                                // which open from 1 upward.
                                if ((artikelItem.ChargenpflichtValue >= 1))
                                {
                                    druckCharge = true;
                                }
                                if ((artikelItem.NachweispflichtValue >= 1))
                                {
                                    druckSerienNr = true;
                                }
                            }
                        }

                        parameters = FillValidateReturnParameters(parameters, druckCharge, druckSerienNr, druckVarianten);
                        // Only this success path clears cancel. The paths that return early leave
                        // cancel as it came in.
                        cancel = false;
                        cancelMessage = string.Empty;
                        return parameters;
                    }
                }

                return FillValidateReturnParameters(parameters, druckCharge, druckSerienNr, druckVarianten);
            }
            catch (Exception ex)
            {
                // The exception is logged, then rethrown to Execute, which turns it into a cancel.
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Loads the form state into fields, runs the handler for the changed field, and returns
        /// the parameters with all state flags written back.
        /// </summary>
        private NamedParameters MenuEtikettendruckValidate(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN MacroProcessEtikettendruckMenu MenuEtikettendruckValidate");

            try
            {
                // cancel is cleared first, so after a handler runs it shows only that handler's
                // checks.
                cancel = false;
                cancelMessage = string.Empty;

                // These values come from the "Show" fields, not from the "ArtikelnummerVon"/"Bis"
                // items that ValidateForm reads.
                var artikelnummerVon = ConversionHelper.ToString(parameters.TryGetItem("ArtikelnummerVonShow").Value);
                var artikelnummerBis = ConversionHelper.ToString(parameters.TryGetItem("ArtikelnummerBisShow").Value);
                var artikelgruppeVon = ConversionHelper.ToString(parameters.TryGetItem("ArtikelgruppeVon").Value);
                var artikelgruppeBis = ConversionHelper.ToString(parameters.TryGetItem("ArtikelgruppeBis").Value);
                // Only the OpenForm handler uses this value.
                var auspraegungId = ConversionHelper.ToInt32(parameters.TryGetItem("AuspraegungId").Value);

                _changedField = ConversionHelper.ToString(parameters.TryGetItem("_ChangedField").Value);

                _nurGrundartikel = ConversionHelper.ToBoolean(parameters.TryGetItem("_NurGrundartikel").Value);
                _chargeSerienNrDrucken = ConversionHelper.ToBoolean(parameters.TryGetItem("_ChargeSerienNrDrucken").Value);
                _freieChargeSerienNr = ConversionHelper.ToBoolean(parameters.TryGetItem("_FreieChargeSerienNrEingabe").Value);

                _chargeSerienNrVisible = ConversionHelper.ToBoolean(parameters.TryGetItem("_ChargeSerienNrVisible").Value);
                _freieChargeSerienNrVisible = ConversionHelper.ToBoolean(parameters.TryGetItem("_FreieChargeSerienNrVisible").Value);

                // These values are read and then overwritten with true at once, so what the form
                // sends for them has no effect. Only a handler can turn them off.
                _refreshDataService = ConversionHelper.ToBoolean(parameters.TryGetItem("_RefreshDataService").Value);
                _recalcDataService = ConversionHelper.ToBoolean(parameters.TryGetItem("_RecalcDataService").Value);

                _refreshDataService = true;
                _recalcDataService = true;

                TraceLog.LogVerbose("CALL MacroProcessEtikettendruckMenu MenuEtikettendruckValidate::_ChangedField:=" + _changedField);

                // Both article-number fields and any field name not listed go to
                // ValidateArtikelnummer. The two group fields only run the group check and then
                // write the state back.
                switch (_changedField)
                {
                    case "OpenForm":
                        return ValidateOpenForm(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, auspraegungId, artikelgruppeVon, artikelgruppeBis);
                    case "ArtikelnummerVonShow":
                        return ValidateArtikelnummer(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                    case "ArtikelnummerBisShow":
                        return ValidateArtikelnummer(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                    case "ArtikelgruppeVon":
                        // Any cancel that ValidateArtikelgruppe sets stays in the ref argument,
                        // and the current state is written back either way.
                        ValidateArtikelgruppe(artikelgruppeVon, artikelgruppeBis, ref cancel, ref cancelMessage);
                        return FillValidateReturnParameters(parameters);
                    case "ArtikelgruppeBis":
                        ValidateArtikelgruppe(artikelgruppeVon, artikelgruppeBis, ref cancel, ref cancelMessage);
                        return FillValidateReturnParameters(parameters);
                    case "NurGrundartikel":
                        return ValidateNurGrundartikel(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                    case "ChargeSerienNrDrucken":
                        return ValidateChargeSerienNrDruck(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                    case "FreieChargenSerienNrEingabe":
                        return ValidateFreieChargeSerienNrEingabe(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                    default:
                        return ValidateArtikelnummer(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            finally
            {
                // Runs on both normal return and rethrow, so every BEGIN trace line has a matching
                // END.
                TraceLog.LogVerbose("END MacroProcessEtikettendruckMenu MenuEtikettendruckValidate");
            }
        }

        /// <summary>
        /// Runs when the form opens. It hides the free-entry option and, for one article with an
        /// AuspraegungId, switches the form to Varianten mode.
        /// </summary>
        private NamedParameters ValidateOpenForm(NamedParameters parameters, ref bool cancel, ref string cancelMessage, string artikelnummerVon, string artikelnummerBis, int auspraegungId, string artikelgruppeVon, string artikelgruppeBis)
        {
            _freieChargeSerienNrVisible = false;

            if (!string.IsNullOrWhiteSpace(artikelnummerVon) && !string.IsNullOrWhiteSpace(artikelnummerBis))
            {
                // Only a single article with auspraegungId above 0 switches to Varianten. For
                // example, "A1" to "A1" with auspraegungId 5 clears both checkboxes and runs the
                // NurGrundartikel rules, while auspraegungId 0 leaves the checkboxes as they are.
                if (artikelnummerVon == artikelnummerBis && auspraegungId > 0)
                {
                    _nurGrundartikel = false;
                    _chargeSerienNrDrucken = false;

                    // The return value is not used, because ValidateNurGrundartikel changes the
                    // shared fields and those are written back at the end.
                    ValidateNurGrundartikel(parameters, ref cancel, ref cancelMessage, artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis);
                }

                _refreshDataService = true;
                _recalcDataService = true;
            }

            return FillValidateReturnParameters(parameters);
        }

        /// <summary>
        /// Checks the group range first and checks the article range only if the group check did
        /// not cancel, so a bad group range hides the article message.
        /// </summary>
        private NamedParameters ValidateArtikelnummer(NamedParameters parameters, ref bool cancel, ref string cancelMessage, string artikelnummerVon, string artikelnummerBis, string artikelgruppeVon, string artikelgruppeBis)
        {
            ValidateArtikelgruppe(artikelgruppeVon, artikelgruppeBis, ref cancel, ref cancelMessage);

            if (!(cancel))
            {
                ValidateArtikelnummerIntern(artikelnummerVon, artikelnummerBis, ref cancel, ref cancelMessage);
            }

            return FillValidateReturnParameters(parameters);
        }

        /// <summary>
        /// Runs when the base-article checkbox changes. Turning it off also turns off
        /// Charge/SerienNr printing and free entry, and the ranges are then checked again.
        /// </summary>
        private NamedParameters ValidateNurGrundartikel(NamedParameters parameters, ref bool cancel, ref string cancelMessage, string artikelnummerVon, string artikelnummerBis, string artikelgruppeVon, string artikelgruppeBis)
        {
            if (!(_nurGrundartikel))
            {
                if (_chargeSerienNrDrucken)
                {
                    _chargeSerienNrDrucken = false;

                    if (_freieChargeSerienNr)
                    {
                        _freieChargeSerienNr = false;
                    }
                }
            }

            // The group check runs only when both bounds are filled. With a bound missing, the
            // Charge/SerienNr options are hidden.
            if (!string.IsNullOrWhiteSpace(artikelgruppeVon) && !string.IsNullOrWhiteSpace(artikelgruppeBis))
            {
                ValidateArtikelgruppe(artikelgruppeVon, artikelgruppeBis, ref cancel, ref cancelMessage);
            }
            else
            {
                _chargeSerienNrVisible = false;
                _freieChargeSerienNrVisible = false;
            }

            // The article check runs only when both bounds are filled. When it runs, it hides
            // every option first and shows again only what that article supports.
            if (!string.IsNullOrWhiteSpace(artikelnummerVon) && !string.IsNullOrWhiteSpace(artikelnummerBis))
            {
                ValidateArtikelnummerIntern(artikelnummerVon, artikelnummerBis, ref cancel, ref cancelMessage);
            }
            else
            {
                _chargeSerienNrVisible = false;
                _freieChargeSerienNrVisible = false;
            }

            _refreshDataService = true;
            _recalcDataService = true;

            return FillValidateReturnParameters(parameters);
        }

        /// <summary>
        /// Runs when the Charge/SerienNr print checkbox changes.
        /// </summary>
        private NamedParameters ValidateChargeSerienNrDruck(NamedParameters parameters, ref bool cancel, ref string cancelMessage, string artikelnummerVon, string artikelnummerBis, string artikelgruppeVon, string artikelgruppeBis)
        {
            // Unchecking printing also clears and hides free entry, with no range check.
            if (!_chargeSerienNrDrucken)
            {
                _freieChargeSerienNr = false;
                _freieChargeSerienNrVisible = false;
                return FillValidateReturnParameters(parameters);
            }

            // A group range with both bounds filled rules out Charge/SerienNr printing, so every
            // related flag and selection control is cleared and the refresh flags are left as they
            // were.
            if (!string.IsNullOrWhiteSpace(artikelgruppeVon) && !string.IsNullOrWhiteSpace(artikelgruppeBis))
            {
                _freieChargeSerienNrVisible = false;
                _chargeSerienNrVisible = false;
                _freieChargeSerienNr = false;
                _chargeSerienNrDrucken = false;
                _mdeeChargenAuswahlVisible = false;
                _mdeeSerienNrAuswahlVisible = false;

                return FillValidateReturnParameters(parameters);
            }

            // For an article range, ValidateArtikelnummerIntern decides which Charge/SerienNr
            // controls to show for the article.
            if (!string.IsNullOrWhiteSpace(artikelnummerVon) && !string.IsNullOrWhiteSpace(artikelnummerBis))
            {
                ValidateArtikelnummerIntern(artikelnummerVon, artikelnummerBis, ref cancel, ref cancelMessage);
            }

            _refreshDataService = true;
            _recalcDataService = true;

            return FillValidateReturnParameters(parameters);
        }

        /// <summary>
        /// Runs when the free Charge/SerienNr entry checkbox changes.
        /// </summary>
        private NamedParameters ValidateFreieChargeSerienNrEingabe(NamedParameters parameters, ref bool cancel, ref string cancelMessage, string artikelnummerVon, string artikelnummerBis, string artikelgruppeVon, string artikelgruppeBis)
        {
            // Unchecking free entry hides its controls. If printing is still on, the article check
            // runs again so the selection controls can be shown instead.
            if (!_freieChargeSerienNr)
            {
                _freieChargeSerienNrVisible = false;
                _mdeeFreieChargeneingabeVisible = false;
                _mdeeFreieSerienNreingabeVisible = false;

                if (_chargeSerienNrDrucken)
                    ValidateArtikelnummerIntern(artikelnummerVon, artikelnummerBis, ref cancel, ref cancelMessage);

                return FillValidateReturnParameters(parameters);
            }

            // A group range with both bounds filled rules out free entry together with printing,
            // so all related flags are cleared.
            if (!string.IsNullOrWhiteSpace(artikelgruppeVon) && !string.IsNullOrWhiteSpace(artikelgruppeBis))
            {
                _freieChargeSerienNrVisible = false;
                _chargeSerienNrVisible = false;
                _chargeSerienNrDrucken = false;
                _freieChargeSerienNr = false;
                _mdeeFreieChargeneingabeVisible = false;
                _mdeeFreieSerienNreingabeVisible = false;

                return FillValidateReturnParameters(parameters);
            }

            // Free entry is allowed only with Charge/SerienNr printing on and base-article mode,
            // so checking it turns both of those on.
            if (!_chargeSerienNrDrucken)
            {
                _chargeSerienNrDrucken = true;
            }

            if (!_nurGrundartikel)
            {
                _nurGrundartikel = true;
            }

            ValidateArtikelnummerIntern(artikelnummerVon, artikelnummerBis, ref cancel, ref cancelMessage);

            // These lines come after the article check, so they override the true that
            // ValidateArtikelnummerIntern may have set.
            _refreshDataService = false;
            _recalcDataService = false;

            return FillValidateReturnParameters(parameters);
        }

        /// <summary>
        /// Checks the group range by comparing both bounds in upper case. If both bounds are blank,
        /// nothing changes.
        /// </summary>
        private void ValidateArtikelgruppe(string artikelgruppeVon, string artikelgruppeBis, ref bool cancel, ref string cancelMessage)
        {
            if ((string.IsNullOrWhiteSpace(artikelgruppeVon) && string.IsNullOrWhiteSpace(artikelgruppeBis)))
                return;

            // For example, Von "B" with Bis "a" compares "B" with "A", which is greater, so the
            // call cancels with a message.
            if (string.Compare(artikelgruppeVon.ToUpper(), artikelgruppeBis.ToUpper()) > 0)
            {
                cancel = true;
                cancelMessage = "Artikelgruppen-Auswahl ist ungültig! Artikelgruppe von muss kleiner sein als Artikelgruppe bis";
                return;
            }
            else if ((string.Compare(artikelgruppeVon.ToUpper(), artikelgruppeBis.ToUpper()) < 0))
            {
                // For a real range with printing on, only the printing flag is cleared, and the
                // visibility and refresh flags stay as they are. With printing off, the call falls
                // through to the lines at the end.
                if (_chargeSerienNrDrucken)
                {
                    _chargeSerienNrDrucken = false;
                    return;
                }
            }
            else if ((string.Compare(artikelgruppeVon.ToUpper(), artikelgruppeBis.ToUpper()) == 0))
            {
                // Equal bounds, such as "a" and "A", refresh and hide the Charge/SerienNr options
                // just like the fall-through path below.
                _recalcDataService = true;
                _refreshDataService = true;

                _freieChargeSerienNrVisible = false;
                _chargeSerienNrVisible = false;

                return;
            }

            // Reached only for a real range when printing was already off.
            _recalcDataService = true;
            _refreshDataService = true;

            _freieChargeSerienNrVisible = false;
            _chargeSerienNrVisible = false;
        }

        /// <summary>
        /// Sets the Charge/SerienNr, free-entry and Varianten controls from the article range and,
        /// for a single article, from its record.
        /// </summary>
        private void ValidateArtikelnummerIntern(string artikelnummerVon, string artikelnummerBis, ref bool cancel, ref string cancelMessage)
        {
            // Every visibility flag is hidden first, so callers get only the controls the code
            // below turns on again. When both bounds are blank, all controls stay hidden.
            _chargeSerienNrVisible = false;
            _freieChargeSerienNrVisible = false;
            _mdeeChargenAuswahlVisible = false;
            _mdeeFreieChargeneingabeVisible = false;
            _mdeeSerienNrAuswahlVisible = false;
            _mdeeFreieSerienNreingabeVisible = false;

            if (string.IsNullOrWhiteSpace(artikelnummerVon) && string.IsNullOrWhiteSpace(artikelnummerBis))
                return;

            // A reversed range cancels with a message and leaves the refresh flags unchanged.
            if (string.Compare(artikelnummerVon.ToUpper(), artikelnummerBis.ToUpper()) > 0)
            {
                cancel = true;
                cancelMessage = "Artikelauswahl ist ungültig! Artikelnummer von muss kleiner sein als Artikelnummer bis";
            }
            else if ((string.Compare(artikelnummerVon.ToUpper(), artikelnummerBis.ToUpper()) < 0))
            {
                _chargeSerienNrVisible = false;
                _freieChargeSerienNrVisible = false;

                // With several articles, the form is forced back to base-article mode. The message
                // is set but cancel is not, and refresh/recalc are switched off.
                if (!_nurGrundartikel)
                {
                    _nurGrundartikel = true;
                    _mdeeVariantenAuswahlVisible = false;
                    cancelMessage = "Etikettendruck mit Varianten mit der Auswahl mehrerer Artikel nicht möglich!";

                    _refreshDataService = false;
                    _recalcDataService = false;
                }

                // If both blocks run, the Charge/SerienNr message replaces the Varianten message,
                // so only the last one is returned.
                if (_chargeSerienNrDrucken)
                {
                    _chargeSerienNrDrucken = false;
                    _freieChargeSerienNr = false;
                    _chargeSerienNrVisible = false;
                    _freieChargeSerienNrVisible = false;
                    cancelMessage = "Etikettendruck mit Chargen und Seriennummern mit der Auswahl mehrerer Artikel nicht möglich!";

                    _refreshDataService = false;
                    _recalcDataService = false;
                }
            }
            else
            {
                if (string.Compare(artikelnummerVon.ToUpper(), artikelnummerBis.ToUpper()) == 0)
                {
                    // A single article: the record is loaded so its Chargenpflicht and
                    // Nachweispflicht values can decide what is shown.
                    var artikelItem = base.Mandant.MainDevice.Entities.Artikel.GetItem(artikelnummerVon, Mandant.Id);

                    if (_nurGrundartikel)
                    {
                        // Either value at 1 or more shows the print option. The free-entry option
                        // appears only once printing is checked.
                        if (artikelItem.ChargenpflichtValue >= 1 || artikelItem.NachweispflichtValue >= 1)
                        {
                            _chargeSerienNrVisible = true;

                            if (_chargeSerienNrDrucken)
                            {
                                _freieChargeSerienNrVisible = true;

                                if (_freieChargeSerienNr)
                                {
                                    // Free-entry fields need a value of 1 or more, and each one
                                    // also hides the matching selection field.
                                    if (!(artikelItem.ChargenpflichtValue < 1))
                                    {
                                        _mdeeChargenAuswahlVisible = false;
                                        _mdeeFreieChargeneingabeVisible = true;
                                    }

                                    if (!(artikelItem.NachweispflichtValue < 1))
                                    {
                                        _mdeeSerienNrAuswahlVisible = false;
                                        _mdeeFreieSerienNreingabeVisible = true;
                                    }
                                }
                                else
                                {

                                    // Selection fields need a value of 2 or more. For example,
                                    // with ChargenpflichtValue 1 and free entry off, neither the
                                    // Charge selection nor the free entry is shown, while a value
                                    // of 2 shows the selection.
                                    if (!(artikelItem.ChargenpflichtValue < 2))
                                    {
                                        _mdeeChargenAuswahlVisible = true;
                                        _mdeeFreieChargeneingabeVisible = false;
                                    }

                                    if (!(artikelItem.NachweispflichtValue < 2))
                                    {
                                        _mdeeSerienNrAuswahlVisible = true;
                                        _mdeeFreieSerienNreingabeVisible = false;
                                    }
                                }
                            }
                        }
                        else if ((artikelItem.ChargenpflichtValue < 1 && artikelItem.NachweispflichtValue < 1))
                        {
                            // An article with neither value at 1 or more cannot print
                            // Charge/SerienNr, so both checkboxes are cleared.
                            _chargeSerienNrVisible = false;
                            _freieChargeSerienNrVisible = false;
                            _chargeSerienNrDrucken = false;
                            _freieChargeSerienNr = false;
                        }
                    }
                    else
                    {
                        // Outside base-article mode, all Charge/SerienNr state is cleared, and the
                        // Varianten selection is shown only if the article has more than one
                        // variant.
                        _chargeSerienNrVisible = false;
                        _freieChargeSerienNrVisible = false;
                        _chargeSerienNrDrucken = false;
                        _freieChargeSerienNr = false;
                        _mdeeChargenAuswahlVisible = false;
                        _mdeeFreieChargeneingabeVisible = false;
                        _mdeeSerienNrAuswahlVisible = false;
                        _mdeeFreieSerienNreingabeVisible = false;

                        var artikelVarianten = ArtikelData.GetVarianten(base.Mandant.MainDevice.RealConnection(), base.Mandant.MainDevice.RealTransaction(), Mandant.Id, artikelItem.Artikelnummer);

                        if (artikelVarianten.Count > 1)
                            _mdeeVariantenAuswahlVisible = true;
                        else
                            _mdeeVariantenAuswahlVisible = false;
                    }
                }

                // Set for a single article only. A range of several articles may leave these flags
                // false from the block above.
                _refreshDataService = true;
                _recalcDataService = true;
            }
        }

        /// <summary>
        /// Writes every state field back to its parameter as the string "TRUE" or "FALSE", plus the
        /// changed-field name. Each handler of MenuEtikettendruckValidate returns through this
        /// method.
        /// </summary>
        private NamedParameters FillValidateReturnParameters(NamedParameters parameters)
        {
            parameters.TryGetItem("_ChangedField").Value = ConversionHelper.ToString(_changedField);

            if (_nurGrundartikel)
                parameters.TryGetItem("_NurGrundartikel").Value = "TRUE";
            else
                parameters.TryGetItem("_NurGrundartikel").Value = "FALSE";

            if (_chargeSerienNrDrucken)
                parameters.TryGetItem("_ChargeSerienNrDrucken").Value = "TRUE";
            else
                parameters.TryGetItem("_ChargeSerienNrDrucken").Value = "FALSE";

            if (_freieChargeSerienNr)
                parameters.TryGetItem("_FreieChargeSerienNrEingabe").Value = "TRUE";
            else
                parameters.TryGetItem("_FreieChargeSerienNrEingabe").Value = "FALSE";

            if (_refreshDataService)
                parameters.TryGetItem("_RefreshDataService").Value = "TRUE";
            else
                parameters.TryGetItem("_RefreshDataService").Value = "FALSE";

            if (_recalcDataService)
                parameters.TryGetItem("_RecalcDataService").Value = "TRUE";
            else
                parameters.TryGetItem("_RecalcDataService").Value = "FALSE";

            if (_chargeSerienNrVisible)
                parameters.TryGetItem("_ChargeSerienNrVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_ChargeSerienNrVisible").Value = "FALSE";

            if (_freieChargeSerienNrVisible)
                parameters.TryGetItem("_FreieChargeSerienNrVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_FreieChargeSerienNrVisible").Value = "FALSE";

            if (_mdeeChargenAuswahlVisible)
                parameters.TryGetItem("_MdeeChargenAuswahlVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_MdeeChargenAuswahlVisible").Value = "FALSE";

            if (_mdeeFreieChargeneingabeVisible)
                parameters.TryGetItem("_MdeeFreieChargeneingabeVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_MdeeFreieChargeneingabeVisible").Value = "FALSE";

            if (_mdeeSerienNrAuswahlVisible)
                parameters.TryGetItem("_MdeeSerienNrAuswahlVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_MdeeSerienNrAuswahlVisible").Value = "FALSE";

            if (_mdeeFreieSerienNreingabeVisible)
                parameters.TryGetItem("_MdeeFreieSerienNreingabeVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_MdeeFreieSerienNreingabeVisible").Value = "FALSE";

            if (_mdeeVariantenAuswahlVisible)
                parameters.TryGetItem("_MdeeVariantenAuswahlVisible").Value = "TRUE";
            else
                parameters.TryGetItem("_MdeeVariantenAuswahlVisible").Value = "FALSE";

            return parameters;
        }

        /// <summary>
        /// Writes the results of ValidateForm. ChargeSerienNrDrucken, which has no underscore, is
        /// "TRUE" when either the Charge or the SerienNr flag is set.
        /// </summary>
        private NamedParameters FillValidateReturnParameters(NamedParameters parameters, bool druckCharge, bool druckSerienNr, bool druckVarianten)
        {
            if (druckCharge | druckSerienNr)
                parameters.TryGetItem("ChargeSerienNrDrucken").Value = "TRUE";
            else
                parameters.TryGetItem("ChargeSerienNrDrucken").Value = "FALSE";

            if (druckCharge)
                parameters.TryGetItem("_DruckCharge").Value = "TRUE";
            else
                parameters.TryGetItem("_DruckCharge").Value = "FALSE";

            if (druckSerienNr)
                parameters.TryGetItem("_DruckSerienNr").Value = "TRUE";
            else
                parameters.TryGetItem("_DruckSerienNr").Value = "FALSE";

            if (druckVarianten)
                parameters.TryGetItem("_DruckVarianten").Value = "TRUE";
            else
                parameters.TryGetItem("_DruckVarianten").Value = "FALSE";

            return parameters;
        }

        /// <summary>
        /// Fills in report and printer settings. Three mandant property values are first copied
        /// into parameters, then the value of property 250200304 decides how the label
        /// configuration is found.
        /// </summary>
        private NamedParameters ExecuteOpen(NamedParameters parameters, ref bool cancel, ref string cancelMessage, string method)
        {
            TraceLog.LogVerbose("BEGIN MacroProcessEtikettendruckMenu ExecuteOpen::" + method);

            try
            {
                EtikettModes mode = EtikettModes.Select;
                EtikettTypen typ = EtikettTypen.Artikel;

                // Both lookup branches replace this default with the first matching configuration.
                var etikettConfig = new EtikettConfig();

                var benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer").Value);

                parameters.TryGetItem("_KundeVkPreis").Value = ConversionHelper.ToString(base.Mandant.PropertyManager.GetValue(250200303));
                parameters.TryGetItem("_DruckSofort").Value = ConversionHelper.ToString(base.Mandant.PropertyManager.GetValue(250200305));
                parameters.TryGetItem("_FreieChargeneingabe").Value = ConversionHelper.ToString(base.Mandant.PropertyManager.GetValue(250200314));

                // Value 1 looks the configuration up by user, mode and type. Value 2 looks it up
                // only for the method "ExecuteOpenArtikelstamm", using the article number, and any
                // other method leaves report and printer unchanged.
                if (ConversionHelper.ToInt32(base.Mandant.PropertyManager.GetValue(250200304)) == 1)
                {
                    etikettConfig = EtikettConfigData.Get(base.Mandant.MainDevice.RealConnection(), base.Mandant.MainDevice.RealTransaction(), Mandant.Id, benutzer, mode, typ).FirstOrDefault();

                    parameters.TryGetItem("_Bericht").Value = etikettConfig.Report;
                    parameters.TryGetItem("_Drucker").Value = etikettConfig.Printer;
                }
                else
                if (ConversionHelper.ToInt32(base.Mandant.PropertyManager.GetValue(250200304)) == 2)
                {
                    if (method == "ExecuteOpenArtikelstamm")
                    {
                        var artikelnummerVon = ConversionHelper.ToString(parameters.TryGetItem("_ArtikelnummerVon").Value);
                        var artikelnummerBis = ConversionHelper.ToString(parameters.TryGetItem("_ArtikelnummerBis").Value);

                        etikettConfig = EtikettConfigData.Get(base.Mandant.MainDevice.RealConnection(), base.Mandant.MainDevice.RealTransaction(), Mandant.Id, benutzer, mode, typ, true, artikelnummerVon, 0, null).FirstOrDefault();

                        parameters.TryGetItem("_Bericht").Value = etikettConfig.Report;
                        parameters.TryGetItem("_Drucker").Value = etikettConfig.Printer;
                    }
                }
                else
                {
                    // Any other property value cancels, because the settings say nothing about how
                    // to choose report and printer.
                    cancel = true;
                    cancelMessage = "Keine Einstellung für Drucker-/Berichtsermittlung definiert.";
                }

                return parameters;
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown, so the caller decides how to report it.
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        #endregion Abstract Processes and Constructor
    }
}
