/*
 * Returns the data of one cost position from a user's Pps entry sessions as macro output
 * parameters. Execute reads the user, session id and position uid from the input and loads the
 * user's session rows. It picks one row and appends its values, including the reference article
 * number, under fixed parameter names. Exceptions become a cancel carrying the exception text.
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
    public class BelegZuordnungPpsReadPositionSitzung : MacroProcessBase
    {
        #region MacroName
        protected override string Name
        {
            get { return "BelegZuordnungPpsReadPositionSitzung"; }
        }
        #endregion

        #region Methods
        #region Execute
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var info = OfficeLineConnectionInfo.GetConnectionInfo(Context);
                // The session owner is taken from the "_Benutzer" parameter, and the session
                // lookup is keyed by this value.
                var benutzer = parameters.TryGetItem("_Benutzer")?.Value?.FormatUnQuoted();

                var erfassungsId = Renlarex.Core.Tools.ConversionHelper.ToInt32(parameters.TryGetItem("_ErfassungsID")?.Value);
                var positionUid = parameters.TryGetItem("_PosZusatzkostenUid")?.Value?.FormatUnQuoted();

                IList<BelegZuordnungPpsSitzungItem> sitzungen = null;

                BelegZuordnungPpsSitzungItem result = null;

                sitzungen = BelegZuordnungPpsSitzungData.GetListByBenutzer(Mandant, benutzer);

                // With no session rows, result stays null and only the user parameter is written.
                if (sitzungen.Any())
                {
                    // The priority is uid, then a non-zero session id, then the first row. A given
                    // uid without a match leaves result null even if a row with the session id
                    // exists.
                    if (!string.IsNullOrWhiteSpace(positionUid))
                        result = sitzungen.FirstOrDefault(p => string.Equals(p.BelegPosUid, positionUid, StringComparison.InvariantCultureIgnoreCase));
                    else if(erfassungsId != 0)
                        result = sitzungen.FirstOrDefault(p => p.Sitzung == erfassungsId);
                    else
                        result = sitzungen.FirstOrDefault();
                }
                
                // "_Benutzer" is written back whether or not a row matched.
                parameters.Add(new NamedParameter("_Benutzer", benutzer, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                
                if (result != null)
                {
                    // The ids go out under "...Neu" names, so they do not share a name with the
                    // caller's "_ErfassungsID" and "_PosZusatzkostenUid" inputs.
                    parameters.Add(new NamedParameter("_ErfassungsIdNeu", result.Sitzung.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int));
                    parameters.Add(new NamedParameter("_PosZusatzkostenUidNeu", result.BelegPosUid, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    // Null amounts become 0 and are formatted with the invariant culture, so 99.95
                    // stays "99.95" even under a culture that uses a comma.
                    parameters.Add(new NamedParameter("_BetragEw", result.GesamtpreisEw.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Decimal));
                    parameters.Add(new NamedParameter("_Position", result.Positionstext, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    parameters.Add(new NamedParameter("_ReferenzArtikelnummer", result.Artikelnummer, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    parameters.Add(new NamedParameter("_EwWkz", result.EwWkz, Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    // EwNks is passed as text and tagged with the Int type, like the session id
                    // above.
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
                // On any exception the macro is cancelled with the exception message, and the
                // parameter set is returned as far as it was filled.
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
