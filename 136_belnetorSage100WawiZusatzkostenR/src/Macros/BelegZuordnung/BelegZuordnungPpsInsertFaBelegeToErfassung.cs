/*
 * Fills a Pps entry session with FA documents selected by the caller's filters. Execute turns the
 * "_Filter..." parameters into nullable filter values, verifies that the session exists and
 * replaces placeholder values with null. It then removes the session's empty Pps rows and inserts
 * the matching documents through the helper. Errors cancel the macro with a message instead of
 * propagating.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungPpsInsertFaBelegeToErfassung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungPpsInsertFaBelegeToErfassung"; }
        }
        #endregion

        #region Methods
        #region Execute
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var info = OfficeLineConnectionInfo.GetConnectionInfo(Context);
                var benutzer = info.CurrentUser;

                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterErfassungsID")?.Value);
                var filterArtikelnummer = parameters.TryGetItem("_FilterArtikelnummer")?.Value?.FormatUnQuoted();
                var filterAuspraegungID = parameters.TryGetItem("_FilterAuspraegungID")?.Value;
                // An empty variant parameter means no variant filter; otherwise its text is
                // converted to an int.
                int? templateVariant = !string.IsNullOrEmpty(filterAuspraegungID)
                    ? (int?)Renlarex.Core.Tools.ConversionHelper.ToInt32(filterAuspraegungID)
                    : null;
                // The flag is either true or null: a false or missing parameter leaves it null
                // instead of passing false to the helper.
                bool? nurNichtBeendeteFA = null;
                if (Renlarex.Core.Tools.ConversionHelper.ToBoolean(parameters.TryGetItem("_FilterNichtBeendeteFA")?.Value))
                    nurNichtBeendeteFA = true;
                var filterKostenart = parameters.TryGetItem("_FilterKostenart")?.Value?.FormatUnQuoted();
                var filterBelIDVon = (int?)Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterBelIDVon")?.Value);
                var filterBelIDBis = (int?)Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_FilterBelIDBis")?.Value);


                var sitzung = BelegZuordnungPpsSitzungData.GetItem(Mandant, erfassungsId);
                if (sitzung == null)
                {
                    cancel = true;
                    cancelMessage = string.Format("Sitzung '{0}' nicht vorhanden.", erfassungsId);
                    return parameters;
                }

                // Zero stands for an unset bound and becomes null. For example, Von "0" and Bis
                // "500" give null and 500, so the helper receives no lower bound.
                if (filterBelIDVon != null && filterBelIDVon == 0)
                    filterBelIDVon = null;
                if (filterBelIDBis != null && filterBelIDBis == 0)
                    filterBelIDBis = null;
                // A variant only counts together with an article number, and variant 0 is treated
                // as none. For example, variant 3 without an article number is dropped to null.
                if (string.IsNullOrEmpty(filterArtikelnummer) || templateVariant.GetValueOrDefault() == 0)
                    templateVariant = null;

                // Empty rows are cleared before the insert, so the insert runs against a session
                // without leftover empty rows.
                BelegZuordnungPpsData.DeleteEmptyBelegZuordnungPps(Mandant, erfassungsId);

                BelegZuordnungPpsHelper.InsertBelegZuordnungFaBelege(Mandant, erfassungsId, filterBelIDVon, filterBelIDBis, filterArtikelnummer, templateVariant, nurNichtBeendeteFA, filterKostenart);

                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }
        #endregion

        #region Prepare
        protected override void Prepare()
        {
        }
        #endregion
        #endregion
    }
}
