/*
 * Sets the IstBearbeitet and IstVerarbeitet flags by hand on each MDE document in the grid
 * selection and brings the related data into line. For each record, the error list is emptied and
 * the flags and status stamp are set. The path then splits on IstVerarbeitet. When it is set, a
 * note with date and employee number is appended to MdeWarnungen, and after the status update the
 * Kommissionierstatus becomes Beendet. When it is cleared, the Verarbeitet and Gedruckt start and
 * end dates are nulled and saved first, and the stored error is cleared after the status update.
 * Positions carry MdeErfasser in BearbeitetVon only while IstBearbeitet is true.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    /// <summary>
    /// gets record from gridview
    /// </summary>
    public class MdeBelegStatusBearbeitet : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeBelegStatusBearbeitet"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Reset first so a successful run reports no cancel, whatever the caller passed
                // in.
                cancel = false;
                cancelMessage = string.Empty;

                // get items
                if (!parameters.Any(p => p.Name == "_IstBearbeitet"))
                    throw new ArgumentNullException("_IstBearbeitet");
                // All three parameters are required before any record is loaded, so a missing one
                // changes nothing.
                if (!parameters.Any(p => p.Name == "_IstVerarbeitet"))
                    throw new ArgumentNullException("_IstVerarbeitet");
                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey"))
                    throw new ArgumentNullException("$Me($IndexSelected).RecordKey");

                // convert to BelegKey
                // -> generate MdeBelKeys from selection
                var keys = AppDesignerHelper.GetMdeBelegKeys(((DataContainerSet<NamedParameter>)parameters).TryGetItem("$Me($IndexSelected).RecordKey"));

                // update record
                keys.ForEach(k =>
                    {
                        // get Beleg
                        var data = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, k.SessionID, k.MachineID, k.MdeBelID);

                        // Fehler-Liste leeren (falls vorhanden)
                        data.Errors.Clear();

                        // Both flags are read per key and applied independently, so IstBearbeitet
                        // may be false while IstVerarbeitet is true.
                        data.IstBearbeitet = ConversionHelper.ToBoolean(((DataContainerSet<NamedParameter>)parameters).TryGetItem("_IstBearbeitet").Value);
                        data.IstVerarbeitet = ConversionHelper.ToBoolean(((DataContainerSet<NamedParameter>)parameters).TryGetItem("_IstVerarbeitet").Value);

                        data.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                        // The note below reads DateTime.Now and the employee number again, so its
                        // time can differ slightly from StatusDatum.
                        data.StatusDatum = DateTime.Now;

                        // IstVerarbeitet picks both this branch and the final step after the
                        // status update. In the note, the separator is added only when text
                        // exists: blank warnings get the note alone, while "X" becomes "X; "
                        // followed by the note.
                        if (data.IstVerarbeitet)
                        {
                            // update Warnungen-Feld mit Hinweis, dass Status manuell gesetzt wurde
                            data.MdeWarnungen += string.IsNullOrWhiteSpace(data.MdeWarnungen) ? "" : "; ";
                            // The format string encloses date and employee number in parentheses.
                            data.MdeWarnungen += string.Format("Kennzeichen 'IstVerarbeitet' manuell gesetzt ({0:f} {1})", DateTime.Now, Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name));
                        }
                        else
                        {
                            // Verarbeitetdatum
                            data.VerarbeitetStartdatum = null;
                            data.VerarbeitetEndedatum = null;

                            // Gedrucktdatum
                            data.GedrucktStartdatum = null;
                            data.GedrucktEndedatum = null;
                            // The nulled dates are saved by their own update calls, before the
                            // status update below.
                            MdeBelegeData.UpdateVerarbeitetDatum(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);
                            MdeBelegeData.UpdateGedrucktDatum(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);
                        }

                        // set 'BearbeitetVon' for the related positions
                        foreach (var pos in data.Positionen)
                        {
                            // Set on the loaded positions before UpdateBelegStatusVerarbeitet,
                            // which receives the same data object; clearing IstBearbeitet blanks
                            // BearbeitetVon.
                            pos.BearbeitetVon = data.IstBearbeitet ? data.MdeErfasser : null;
                        }

                        // update Record
                        MdeBelegeData.UpdateBelegStatusVerarbeitet(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);

                        // Fehlermeldung löschen (falls vorhanden)
                        if (!data.IstVerarbeitet)
                            MdeBelegeData.ClearError(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), data);

                        else 
                        { 
                            // bei Verarbeitet den Kommissionierstatus auf beendet setzen
                            BuildAbfData.SetKommissionierStatus(Mandant, data, belnetor.Mde.MdeKommissionierstatus.Beendet);
                        }
                    });

                return parameters;
            }
            catch (Exception ex)
            {
                // Records handled before a failing key keep their changes on the transaction;
                // later keys are skipped.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }


        /// <summary>
        /// Nothing to prepare; all work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
