/*
 * Reports how purchase units are set up for a supplier, article and variant, using the entries
 * from ArtikelLieferantMengeneinheitData.Get. _DataMengeneinheitModus is 0 when there are no
 * entries, 2 when a standard entry exists (and _Einkaufsmengeneinheit then holds its unit), and 1
 * when entries exist but none is standard. On success, cancel and cancelMessage are returned as
 * received.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.LieferantMengeneinheiten
{
    public class LieferantMengeneinheitenEkValidate : MacroProcessBase
    {
        protected override string Name
        {
            get { return "LieferantMengeneinheitenEkValidate"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var lieferant = ConversionHelper.ToString(parameters.TryGetItem("_Lieferant").Value);
                var artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
                var auspraegungId = ConversionHelper.ToInt32(parameters.TryGetItem("_AuspraegungID").Value);
                var artikelLieferantMengeneinheitEkEntries = ArtikelLieferantMengeneinheitData.Get(this.Mandant, lieferant, artikelnummer, auspraegungId, true);
                // A null result and an empty list are treated the same way, as mode 0.
                if (artikelLieferantMengeneinheitEkEntries == null || artikelLieferantMengeneinheitEkEntries.Any() == false)
                    parameters.SetParameter("_DataMengeneinheitModus", 0);
                else if (artikelLieferantMengeneinheitEkEntries.Exists(p => p.IstStandard))
                {
                    // If several entries are flagged IstStandard, Find returns the first one.
                    parameters.SetParameter("_Einkaufsmengeneinheit", artikelLieferantMengeneinheitEkEntries.Find(p => p.IstStandard)?.Einkaufsmengeneinheit);
                    parameters.SetParameter("_DataMengeneinheitModus", 2);
                }
                else
                {
                    parameters.SetParameter("_DataMengeneinheitModus", 1);
                }
                return parameters;
            }
            catch (Exception ex)
            {
                // The exception message becomes the cancel text, and no output parameter is set.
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
