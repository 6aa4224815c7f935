/*
 * Looks up an article by pArtikelnummer for the Mandant and writes its Gebinde conversion factor
 * and decimal settings back into the parameters, which the caller receives on return. The lookup
 * uses the main device's connection and transaction. A null result raises an OfficeLineException
 * with the article number in its text, and the catch turns that into a cancel.
 */
using System;
using System.Linq;

using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;

using Renlarex.Shared.RealTimeData.Common;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeKommLagerAddPosInitArtikelData : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeKommLagerAddPosInitArtikelData"; } }



        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "pArtikelnummer")) throw new ArgumentNullException("pArtikelnummer");
                if (!parameters.Any(p => p.Name == "pAuspraegungID")) throw new ArgumentNullException("pAuspraegungID");


                ArtikelItem artikel = ArtikelData.Get(
                    Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(),
                    Mandant.Id,
                    ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pArtikelnummer").Value.FormatUnQuoted().ToString(),
                    false
                ) ?? throw new OfficeLineException(25020, "Artikel " + ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pArtikelnummer").Value.FormatUnQuoted().ToString() + " nicht gefunden.");


                // A null or zero VK factor counts as 1, and so does a null or zero VPVK factor;
                // the product is the Gebinde factor. For example, VK null and VPVK 12 give 1 × 12
                // = 12, and VK 6 and VPVK 0 give 6 × 1 = 6.
                decimal umrechnungsfaktor = (artikel.UmrechnungsfaktorVK ?? 0) != 0 ? (artikel.UmrechnungsfaktorVK ?? 0) : 1;
                umrechnungsfaktor *= ((artikel.UmrechnungsfaktorVPVK ?? 0) != 0 ? (artikel.UmrechnungsfaktorVPVK ?? 0) : 1);
                parameters.SetParameter("_UmrechnungGebinde", umrechnungsfaktor);
                // A null decimal setting is written as 0.
                parameters.SetParameter("_Dezimalstellen", artikel.DezimalstellenBasis ?? 0);
                parameters.SetParameter("_DezimalstellenVK", artikel.DezimalstellenVK ?? 0);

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
