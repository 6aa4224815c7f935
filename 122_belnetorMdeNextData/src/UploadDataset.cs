/*
 * Bundles every kind of MDE record that is uploaded together: documents, images, load carriers,
 * positions and their references, batches, serial numbers, pallets, colli, feedback and scanned
 * positions. The lists are not initialized, so each one stays null until it is assigned.
 */
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    public class UploadDataset
    {
        public List<MdeBeleg> MdeBelege { get; set; }
        public List<MdeBelegeBilderItem> MdeBelegeBilder { get; set; }
        public List<MdeBelegLadungstraeger> MdeBelegeLadungstraeger { get; set; }
        public List<MdeBelegPosition> MdePositionen { get; set; }
        public List<MdeBelegPositionLadungstraeger> MdePositionenLaungstraeger { get; set; }
        public List<MdeBelegPositionReferenz> MdeReferenzen { get; set; }
        public List<MdeBelegPositionReferenzCh> MdeChargen { get; set; }
        public List<MdeBelegPositionReferenzSn> MdeSerien { get; set; }
        public List<MdeBelegPositionReferenzPal> MdePaletten { get; set; }
        public List<MdeBelegPositionReferenzColli> MdeCollies { get; set; }
        public List<MdeRueckMeldungenItem> MdeRueckmeldungen { get; set; }
        public List<GescanntePositionItem> GescanntePositionen { get; set; }
    }
}
