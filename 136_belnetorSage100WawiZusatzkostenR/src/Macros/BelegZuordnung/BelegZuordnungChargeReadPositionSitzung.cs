/*
 * Looks up a user's assignment sessions and copies the data of one cost position back into the
 * macro parameters. Execute reads the user, session id and position uid from the incoming
 * parameters and loads every session row for that user. It picks one row and appends its values as
 * output parameters, with the ids carrying a "Neu" suffix. Failures are not thrown to the caller;
 * they are reported through cancel and cancelMessage.
 */
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using System.Collections.Generic;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;
using System.Globalization;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Macros.BelegZuordnung
{
    public class BelegZuordnungChargeReadPositionSitzung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungChargeReadPositionSitzung"; }
        }
        #endregion

        #region Methods
        #region Execute
        /// <summary>
        /// Rows are selected in this order: a non-blank position uid first, then a non-zero session
        /// id, then the first row of the list. If a uid is given but matches no row, the session id
        /// is not tried and no position data is added.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var info = OfficeLineConnectionInfo.GetConnectionInfo(Context);
                var benutzer = info.CurrentUser;
                var benutzerName = info.Mandant.Benutzer.Name;
                // The session owner comes from the caller's "_Benutzer" parameter, so the lookup
                // below is keyed by that value.
                var benutzerLibra = parameters.TryGetItem("_Benutzer")?.Value?.FormatUnQuoted();

                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_ErfassungsID")?.Value);
                var positionUid = parameters.TryGetItem("_PosZusatzkostenUid")?.Value?.FormatUnQuoted();

                IList<BelegZuordnungChargeSitzungItem> sitzungen = null;

                BelegZuordnungChargeSitzungItem result = null;

                sitzungen = BelegZuordnungChargeSitzungData.GetListByBenutzer(Mandant, benutzerLibra);

                if (sitzungen.Any())
                {
                    if (!string.IsNullOrWhiteSpace(positionUid))
                        result = sitzungen.FirstOrDefault(p => string.Equals(p.BelegPosUid, positionUid, StringComparison.InvariantCultureIgnoreCase));
                    else if(erfassungsId != 0)
                        result = sitzungen.FirstOrDefault(p => p.Sitzung == erfassungsId);
                    else
                        result = sitzungen.FirstOrDefault();
                }

                // The user is written back even when no row matched, so a non-cancelled run
                // returns at least this parameter.
                parameters.Add(new NamedParameter("_Benutzer", benutzerLibra, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));

                if (result != null)
                {
                    parameters.Add(new NamedParameter("_ErfassungsIdNeu", result.Sitzung.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int));
                    parameters.Add(new NamedParameter("_PosZusatzkostenUidNeu", result.BelegPosUid, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    // A missing amount becomes 0. The invariant culture keeps the dot as decimal
                    // separator, so 1234.5 is passed as "1234.5" whatever the thread culture.
                    parameters.Add(new NamedParameter("_BetragEw", result.GesamtpreisEw.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Decimal));
                    parameters.Add(new NamedParameter("_Position", result.Positionstext, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    parameters.Add(new NamedParameter("_EwWkz", result.EwWkz, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    parameters.Add(new NamedParameter("_EwNks", result.EwNks.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int));
                    parameters.Add(new NamedParameter("_Kostenart", result.Kostenart, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    parameters.Add(new NamedParameter("_KostenartBezeichnung", result.KostenartBezeichnung, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                }

                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                // Any exception cancels the macro with its message, and parameters added before
                // the failure stay in the returned set.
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
