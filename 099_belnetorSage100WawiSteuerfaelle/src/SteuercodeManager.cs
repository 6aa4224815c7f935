using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    /// <summary>Applies tax codes the user chose on the form (user field USER_IstSteuercodeByOL of the document).</summary>
    public class SteuercodeManager
    {
        private readonly Mandant _mandant;

        public SteuercodeManager(Mandant mandant) { _mandant = mandant; }

        /// <summary>
        /// When the codes were chosen on the form, the article positions keep them: each is marked as set by hand
        /// (SteuercodeKennzeichen 1) and counts as its original code; otherwise nothing changes.
        /// </summary>
        public void SetSteuercodes(Beleg beleg)
        {
            if (!ConversionHelper.ToBoolean(beleg.UserProperties["USER_IstSteuercodeByOL"]?.Value)) return;
            foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
            {
                pos.SteuercodeKennzeichen = 1;
                pos.SteuercodeOld = pos.Steuercode;
            }
        }
    }
}
