/*
 * Macro that inserts charge cost assignments into an existing assignment session. Execute reads
 * the session id and the filter values from the named parameters and turns blank or invalid values
 * into null. It checks that the session exists, removes the session's empty charge assignments and
 * then calls BelegZuordnungChargeHelper.InsertBelegZuordnungChargen with the filters. Every
 * failure, including a missing session, is reported through cancel and cancelMessage, and the same
 * parameters object is returned.
 */
using System;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.ControlCenter.Shared;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungChargeInsertChargenToErfassung : MacroProcessBase
    {
        protected override string Name
        {
            get { return "BelegZuordnungChargeInsertChargenToErfassung"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Aktuelle Verbindung holen
                var aktInfo = OfficeLineConnectionInfo.GetConnectionInfo(Context);
                // Aktueller Benutzer (SageLogin) aus Kontext holen
                var aktUser = aktInfo.CurrentUser;

                var erfassungId = ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);
                var artikelnummer = parameters.TryGetItem("_FilterArtikelnummer")?.Value?.FormatUnQuoted();
                var auspraegungId = parameters.TryGetItem("_FilterAuspraegungID")?.Value;
                // An empty value gives null. The value is later also set to null when there is no
                // article number or the id converts to 0, so no variant filter is passed.
                var auspraegung_id = (string.IsNullOrEmpty(auspraegungId)) ? (int?)null : (ConversionHelper.ToInt32(auspraegungId));
                // Stays null unless _FilterChargeAktiv converts to true, so this filter is either
                // true or absent, never false.
                bool? filter_nur_aktive_chargen_beachten = null;
                if (ConversionHelper.ToBoolean(parameters.TryGetItem("_FilterChargeAktiv")?.Value))
                    filter_nur_aktive_chargen_beachten = true;

                // Einfügefilter beachten: Kostenart, Charge von-bis, Verfallsdatum von-bis
                string filterKostenart = parameters.TryGetItem("_FilterKostenart")?.Value?.FormatUnQuoted();
                string filterChargeVon = parameters.TryGetItem("_FilterChargeVon")?.Value?.FormatUnQuoted();
                string filterChargeBis = parameters.TryGetItem("_FilterChargeBis")?.Value?.FormatUnQuoted();
                // Whitespace-only charge bounds are passed as null, the same as missing ones.
                if (string.IsNullOrWhiteSpace(filterChargeVon)) filterChargeVon = null;
                if (string.IsNullOrWhiteSpace(filterChargeBis)) filterChargeBis = null;

                DateTime? filterVerfallsdatumVon = ConversionHelper.ToDateTime(parameters.TryGetItem("_FilterVerfallsdatumVon")?.Value);
                // A date that DateTimeHelper rejects is passed as null, so no lower expiry bound
                // is sent. The upper bound two lines below is handled the same way.
                if (!(DateTimeHelper.IsValidDateTime(filterVerfallsdatumVon.Value))) filterVerfallsdatumVon = null;

                DateTime? filterVerfallsdatumBis = ConversionHelper.ToDateTime(parameters.TryGetItem("_FilterVerfallsdatumBis")?.Value);
                if (!(DateTimeHelper.IsValidDateTime(filterVerfallsdatumBis.Value))) filterVerfallsdatumBis = null;

                // Hier wird immer gelesen, damit bei Verbindungswechsel diese Information auch zu Verfügung steht!
                BelegZuordnungChargeSitzungItem o_Data = null;
                // A missing session cancels with its id in the message, for example "Sitzung '5'
                // nicht vorhanden.", before anything is deleted or inserted.
                o_Data = BelegZuordnungChargeSitzungData.GetItem(Mandant, erfassungId);
                if (o_Data == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungId);
                    return parameters;
                }

                // Bei Felder ohne Filterwert die Namedparameterwerte auf ‘NULL’ setzen

                // Filter Keine Daten 'NULL' setzen

                if (string.IsNullOrEmpty(artikelnummer) || auspraegung_id == 0)
                    auspraegung_id = null;

                // Empty charge assignments of this session are removed before the insert runs.
                // Both calls use the macro's Mandant and the same session id.
                BelegZuordnungChargeData.DeleteEmptyBelegZuordnungChargen(this.Mandant, erfassungId);

                // Aufruf von BelegZuordnungChargeHelper.InsertBelegZuordnungChargen aus ControlCenter plugin
                BelegZuordnungChargeHelper.InsertBelegZuordnungChargen(Mandant, erfassungId, artikelnummer, auspraegung_id, filterChargeVon, filterChargeBis, filterVerfallsdatumVon, filterVerfallsdatumBis, filter_nur_aktive_chargen_beachten, filterKostenart);

                // Success explicitly clears any cancel state the caller passed in.
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                // Exceptions from conversion, lookup, delete or insert all end here as a
                // cancellation carrying the exception's message.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }
        protected override void Prepare()
        {
        }
    }
}
