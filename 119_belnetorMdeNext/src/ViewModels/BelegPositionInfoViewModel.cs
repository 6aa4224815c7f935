/*
 * Holds one display row of a document position and turns its quantity, charge or serial number,
 * shipping unit and storage place into ready-made strings for binding. FromMdeBelegPosition turns
 * one MdeBelegPosition into rows. It fills a base row from the position, then clones it once per
 * charge and once per serial number found in the position's references, or returns the base row
 * alone when there are none. Clone relies on MemberwiseClone, so all rows share reference members
 * such as LagerplatzItem.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.ViewModels
{
    public class BelegPositionInfoViewModel : MdeBaseViewModel
    {
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }

        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
        public int? PosIndex { get; set; }
        public MdePositionsType PosType { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string AuspraegungText { get; set; }
        public string Bezeichnung1 { get; set; }
        public decimal? Menge { get; set; }
        public string Mengeneinheit { get; set; }
        public string Charge { get; set; }
        public string Seriennummer { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public string VersandeinheitBatchId { get; set; }
        public string Ladungstraeger { get; set; }
        public short? Dezimalstellen { get; set; }

        /// <summary>
        /// A null Menge counts as 0 and a null Dezimalstellen as 0 decimals. The N format uses the
        /// current culture, so Menge 1234.5 with Dezimalstellen 2 and unit kg gives "1,234.50 kg"
        /// under en-US.
        /// </summary>
        public string MengeBezeichnung { get => (Menge ?? 0).ToString($"N{Dezimalstellen ?? 0}") + " " + Mengeneinheit; }
        public string ChargeSerienNrShow
        {
            get
            {
                // Charge takes priority, so when both are filled only the charge is shown. Null
                // means neither is set, which ChargeSerienNrShowHeight turns into height 0.
                if (!string.IsNullOrWhiteSpace(Charge)) return Resources.AppResources.CaptionCharge + ": " + Charge;
                if (!string.IsNullOrWhiteSpace(Seriennummer)) return Resources.AppResources.CaptionSerien + ": " + Seriennummer;
                return null;
            }
        }
        public int ChargeSerienNrShowHeight { get => string.IsNullOrWhiteSpace(ChargeSerienNrShow) ? 0 : 22; }
        public string VENummer
        {
            get
            {
                // A null or zero Versandeinheit falls through to the batch id, and when that is
                // blank too the NewNVE resource text is shown.
                if (Versandeinheit.GetValueOrDefault() != 0) return Versandeinheit.ToString();
                if (!string.IsNullOrWhiteSpace(VersandeinheitBatchId)) return VersandeinheitBatchId;
                return Resources.AppResources.NewNVE;
            }
        }

        public LagerplaetzeItem LagerplatzItem { get; set; }
        /// <summary>
        /// Returns an empty string, not null, when no storage place is attached.
        /// </summary>
        public string Lagerplatz { get => LagerplatzItem != null ? LagerplatzItem.Kurzbezeichnung : ""; }

        /// <summary>
        /// This is a shallow copy: value members are copied, while LagerplatzItem stays the same
        /// object in the original and the clone.
        /// </summary>
        public BelegPositionInfoViewModel Clone() => (BelegPositionInfoViewModel)this.MemberwiseClone();

        public static IEnumerable<BelegPositionInfoViewModel> FromMdeBelegPosition(MdeBelegPosition mdePos)
        {
            var posCount = 1;
            var mdeBelegPos = new List<BelegPositionInfoViewModel>();

            var viewModelBase = new BelegPositionInfoViewModel()
            {
                Mandant = mdePos.Mandant,
                MachineID = mdePos.MachineID,
                SessionID = mdePos.SessionID,
                MdeBelID = mdePos.MdeBelID,
                MdeBelPosID = mdePos.MdeBelPosID,
                PosIndex = mdePos.PosIndex,
                PosType = mdePos.PosType,
                Artikelnummer = mdePos.Artikelnummer,
                AuspraegungID = mdePos.AuspraegungID,
                AuspraegungText = mdePos.AuspraegungText,
                Bezeichnung1 = mdePos.Bezeichnung1,
                Menge = mdePos.Menge,
                Mengeneinheit = mdePos.Mengeneinheit,
                Versandeinheit = mdePos.PaletteItem?.Versandeinheit,
                Belegjahr = mdePos.PaletteItem?.Belegjahr,
                VersandeinheitBatchId = mdePos.PaletteItemBatchId,
                Ladungstraeger = String.Join(", ", mdePos
                                                    .Ladungstraeger.Where(a => a.Typ == MdeLadungstraegerTyp.BelegPosition)
                                                    .OrderBy(a => a.IstHauptLadungstraeger)
                                                    .Select(a => a.Ladungstraeger).Distinct()),
                LagerplatzItem = mdePos.Lagerplatz
            };
            // A null MengeArt is treated as 0. Any value without a case leaves Dezimalstellen
            // null, which MengeBezeichnung shows with no decimals. EinheitKunde and EinheitVK
            // share the VK decimal count.
            switch (mdePos.MengeArt ?? 0)
            {
                case ArtikelMengenart.EinheitBasis:
                    viewModelBase.Dezimalstellen = mdePos.ArtikelItem?.DezimalstellenBasis;
                    break;
                case ArtikelMengenart.EinheitKunde:
                case ArtikelMengenart.EinheitVK:
                    viewModelBase.Dezimalstellen = mdePos.ArtikelItem?.DezimalstellenVK;
                    break;
                case ArtikelMengenart.EinheitLager:
                    viewModelBase.Dezimalstellen = mdePos.ArtikelItem?.DezimalstellenLager;
                    break;
            }

            // Every charge and every serial number of every reference gets its own cloned row, so
            // references holding 2 charges and 3 serial numbers in total give 5 rows. These rows
            // switch to the base unit and base decimals whatever MengeArt chose.
            foreach (var referenz in mdePos.Referenzen)
            {
                foreach (var charge in referenz.Chargen)
                {
                    var viewModel = viewModelBase.Clone();
                    viewModel.Charge = charge.Charge;
                    viewModel.Menge = charge.Menge;
                    viewModel.Mengeneinheit = mdePos.MengeBasiseinheit;
                    viewModel.Dezimalstellen = mdePos.ArtikelItem?.DezimalstellenBasis;
                    mdeBelegPos.Add(viewModel);
                }
                foreach (var serie in referenz.Serien)
                {
                    var viewModel = viewModelBase.Clone();
                    viewModel.Seriennummer = serie.Seriennummer;
                    // posCount stays 1, so each serial-number row shows quantity 1.
                    viewModel.Menge = posCount;
                    viewModel.Mengeneinheit = mdePos.MengeBasiseinheit;
                    viewModel.Dezimalstellen = mdePos.ArtikelItem?.DezimalstellenBasis;
                    mdeBelegPos.Add(viewModel);
                }
            }
            // The base row is added only when no reference carries any charge or serial number, so
            // the result always holds at least one row.
            if (!mdePos.Referenzen.SelectMany(a => a.Chargen).Any() && !mdePos.Referenzen.SelectMany(a => a.Serien).Any())
                mdeBelegPos.Add(viewModelBase);

            return mdeBelegPos;
        }
    }
}
