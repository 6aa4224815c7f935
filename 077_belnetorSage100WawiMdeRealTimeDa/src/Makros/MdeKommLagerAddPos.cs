/*
 * Adds one prepared position to a KommLager through MdeBuildFreigabeKommLager. It checks that the
 * required parameters exist and builds an MdeKommLagerShortItem for the Mandant from the
 * connection, Artikelnummer and Auspraegung. That item goes to AddNewPreparedPosition together
 * with the KommLager id, quantity and memo. Errors collected by the builder and thrown exceptions
 * both end in cancel = true with a message.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{

    public class MdeKommLagerAddPos : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeKommLagerAddPos"; } }


        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // A missing required name throws an ArgumentNullException carrying that name, and
                // the catch turns its text into the cancel message.
                if (!parameters.Any(p => p.Name == "pConnID")) throw new ArgumentNullException("pConnID");
                if (!parameters.Any(p => p.Name == "pKommLagerId")) throw new ArgumentNullException("pKommLagerId");
                if (!parameters.Any(p => p.Name == "pArtikelnummer")) throw new ArgumentNullException("pArtikelnummer");
                if (!parameters.Any(p => p.Name == "pAuspraegungID")) throw new ArgumentNullException("pAuspraegungID");
                if (!parameters.Any(p => p.Name == "pMenge")) throw new ArgumentNullException("pMenge");

                // Stuecklistentyp is set to 0 for every position added here, and the Artikelnummer
                // is taken unquoted through FormatUnQuoted.
                var artikel = new MdeKommLagerShortItem
                {
                    Mandant = Mandant.Id,
                    ConnID = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pConnID").Value.ToInt32(),
                    Artikelnummer = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pArtikelnummer").Value.FormatUnQuoted().ToString(),
                    AuspraegungID = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pAuspraegungID").Value.ToInt32(),
                    Stuecklistentyp = 0
                };
                var buildFreigabeKommLager = new MdeBuildFreigabeKommLager(Mandant);
                buildFreigabeKommLager.AddNewPreparedPosition(
                    artikel,
                    ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pKommLagerId").Value.ToInt32(),
                    ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pMenge").Value.ToDecimal(),
                    ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pMemo").Value.FormatUnQuoted().ToString());
                // Errors the builder collects rather than throws become the result here: any entry
                // sets cancel, and their summary becomes the message, replacing the empty values
                // set at the start.
                cancel = buildFreigabeKommLager.Errors.Any();
                cancelMessage = buildFreigabeKommLager.Errors.GetDescriptionSummary();

                return parameters;
            }
            catch (Exception e)
            {
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }



        protected override void Prepare()
        {
        }
    }
}
