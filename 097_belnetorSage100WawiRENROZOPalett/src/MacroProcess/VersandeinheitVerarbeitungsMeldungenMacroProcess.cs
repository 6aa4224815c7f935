/*
 * Answers a macro call about the processing messages of one shipping unit. Depending on _Method,
 * it either deletes the stored messages and returns how many were removed, or reads one record and
 * returns three error flags with their message texts. The shipping unit number and document year
 * come from the call parameters. Data access goes through PalettenData with the current Mandant.
 * Errors are logged and handed back as a _CanceledMessage parameter rather than thrown.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    /// <summary>
    /// Liest oder löscht die RENROZO-Fehlermeldungen zur Versandeinheiten über VERSANDEINHEIT_VERARBEITUNG_MELDUNGEN
    /// </summary>
    public class VersandeinheitVerarbeitungsMeldungenMacroProcess : MacroProcessBase
    {

        protected override string Name
        {
            get { return "VersandeinheitVerarbeitungsMeldungenMacroProcess"; }
        }
                
        protected override void Prepare()
        {
        }

        /// <summary>
        /// Builds a fresh result set instead of returning the incoming parameters, so the caller
        /// gets only the outputs of the chosen branch or the error message.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {

            var returnParms = new NamedParameters();
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                                
                // Parameter aus eigener Methode holen
                var istScanVerarbeitetFehler = false;
                // These defaults are returned by the read branch when no record exists: every flag
                // false and every message null.
                string scanVerarbeitetMeldung = null;
                var istVerarbeitet2FertigmeldungFehler = false;
                string verarbeitet2FertigmeldungMeldung = null;
                var istApplikatorFehler = false;
                string applikatorMeldungen = null;                
                // The year is converted from the value's unquoted text into a 16-bit number.
                var belegjahr = Renlarex.Core.Tools.ConversionHelper.ToInt16(parameters.TryGetItem("_Belegjahr")?.Value?.FormatUnQuoted());
                var vsEString = Renlarex.Core.Tools.ConversionHelper.ToString(parameters.TryGetItem("_Versandeinheit")?.Value);
                
                // A missing, blank or non-numeric shipping unit leaves this at 0, because
                // long.TryParse sets its output to 0 on failure. The delete or read then runs with
                // unit 0 instead of stopping.
                long versandeinheit = 0;
                if (!string.IsNullOrWhiteSpace(vsEString))
                {
                    long.TryParse(vsEString, out versandeinheit);
                }


                // Method
                var method = Renlarex.Core.Tools.ConversionHelper.ToString(parameters.TryGetItem("_Method")?.Value);

                // Only "Delete", in any letter case, deletes. Every other value, including a
                // missing or empty _Method, falls through to the read branch.
                if (string.Equals(method, "Delete", StringComparison.InvariantCultureIgnoreCase))
                {                   
                    // The number returned by the delete is passed back as the Int32 parameter
                    // _Anzahl.
                    var anzahl = PalettenData.DeleteVersandeinheitVerarbeitungMeldungen(this.Mandant, versandeinheit, belegjahr);



                    // Parameter anhängen
                    var param = new NamedParameter("_Anzahl", ConversionHelper.ToString(anzahl, true), DataTypeSimple.Int32);
                    returnParms.Add(param);


                }
                else // Read
                {
                    using (var reader = PalettenData.GetVersandeinheitVerarbeitungMeldungenReader(this.Mandant, versandeinheit, belegjahr))
                    {
                        // Only the first row is used and any further rows are ignored. With no row
                        // at all, the defaults set above are returned.
                        if (reader.Read())
                        {

                            istScanVerarbeitetFehler = ConversionHelper.ToBoolean(reader.GetValue("IstScanVerarbeitetFehler"));
                            scanVerarbeitetMeldung = ConversionHelper.ToString(reader.GetValue("ScanVerarbeitetMeldung"), true);

                            istVerarbeitet2FertigmeldungFehler = ConversionHelper.ToBoolean(reader.GetValue("IstVerarbeitet2FertigmeldungFehler"));
                            verarbeitet2FertigmeldungMeldung = ConversionHelper.ToString(reader.GetValue("Verarbeitet2FertigmeldungMeldung"), true);

                            istApplikatorFehler = ConversionHelper.ToBoolean(reader.GetValue("IstApplikatorFehler"));
                            applikatorMeldungen = ConversionHelper.ToString(reader.GetValue("ApplikatorMeldungen"), true);

                        }
                    }

                    // Parameter anhängen
                    var param = new NamedParameter("_IstScanVerarbeitetFehler", ConversionHelper.ToString(istScanVerarbeitetFehler, true), DataTypeSimple.Boolean);
                    returnParms.Add(param);

                    // Each flag goes out as a Boolean parameter and each message as a String
                    // parameter. A message is null when no row was found.
                    param = new NamedParameter("_ScanVerarbeitetMeldung",scanVerarbeitetMeldung,DataTypeSimple.String);
                    returnParms.Add(param);

                    param = new NamedParameter("_IstVerarbeitet2FertigmeldungFehler", ConversionHelper.ToString(istVerarbeitet2FertigmeldungFehler, true), DataTypeSimple.Boolean);
                    returnParms.Add(param);

                    param = new NamedParameter("_Verarbeitet2FertigmeldungMeldung", verarbeitet2FertigmeldungMeldung, DataTypeSimple.String);
                    returnParms.Add(param);
                    
                    param = new NamedParameter("_IstApplikatorFehler", ConversionHelper.ToString(istApplikatorFehler, true), DataTypeSimple.Boolean);
                    returnParms.Add(param);

                    param = new NamedParameter("_ApplikatorMeldungen", applikatorMeldungen, DataTypeSimple.String);                    
                    returnParms.Add(param);

                }

                return returnParms;
            }
            catch (Exception ex)
            {
                // The exception message is added to the same result set as _CanceledMessage, so
                // parameters added before the failure stay in it too.
                TraceLog.LogException(ex);
                var param = new NamedParameter("_CanceledMessage", ex.Message, DataTypeSimple.String);
                returnParms.Add(param);
                return returnParms;
            }
        }
    }
}
