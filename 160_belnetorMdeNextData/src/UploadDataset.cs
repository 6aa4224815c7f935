/*
 * Bundles lists of MDE documents, their images and load carriers, positions with their load
 * carriers, references with their batches, serials, pallets and collis, feedback entries and
 * scanned positions into one object for upload. Every list starts empty rather than null, so a
 * consumer can iterate each one without a null check unless a caller assigns null. The class keeps
 * no links between the lists, so related entries have to be added to each list they belong in.
 */
using System.Collections.Generic;

namespace belnetor.MdeNext.Data
{
    public class UploadDataset
    {
        public List<MdeBeleg> MdeBelege { get; set; } = new List<MdeBeleg>();

        public List<MdeBelegeBilderItem> MdeBelegeBilder { get; set; } = new List<MdeBelegeBilderItem>();

        public List<MdeBelegLadungstraeger> MdeBelegeLadungstraeger { get; set; } = new List<MdeBelegLadungstraeger>();

        public List<MdeBelegPosition> MdePositionen { get; set; } = new List<MdeBelegPosition>();

        public List<MdeBelegPositionLadungstraeger> MdePositionenLaungstraeger { get; set; } = new List<MdeBelegPositionLadungstraeger>();

        public List<MdeBelegPositionReferenz> MdeReferenzen { get; set; } = new List<MdeBelegPositionReferenz>();

        public List<MdeBelegPositionReferenzCh> MdeChargen { get; set; } = new List<MdeBelegPositionReferenzCh>();

        public List<MdeBelegPositionReferenzSn> MdeSerien { get; set; } = new List<MdeBelegPositionReferenzSn>();

        public List<MdeBelegPositionReferenzPal> MdePaletten { get; set; } = new List<MdeBelegPositionReferenzPal>();

        public List<MdeBelegPositionReferenzColli> MdeCollies { get; set; } = new List<MdeBelegPositionReferenzColli>();

        public List<MdeRueckMeldungenItem> MdeRueckmeldungen { get; set; } = new List<MdeRueckMeldungenItem>();

        public List<GescanntePositionItem> GescanntePositionen { get; set; } = new List<GescanntePositionItem>();
    }
}
