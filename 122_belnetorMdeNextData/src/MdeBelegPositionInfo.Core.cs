/*
 * Flattens one MdeBelegPosition into display rows. A core copy takes the position's identifying,
 * article, quantity, pallet and main load-carrier data; then each batch and each serial number
 * found across all references becomes its own shallow copy of that core, carrying just that one
 * value. If no reference holds any batch or serial, the core itself is the single row.
 * ChargeSerienBezeichnung then gives each row's batch, or else its serial, for display.
 */
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public class MdeBelegPositionInfoItem
    {
        public short Mandant { get; set; }

        public string MachineID { get; set; }

        public int SessionID { get; set; }

        public long MdeBelID { get; set; }

        public int MdeBelPosID { get; set; }

        public int? PosIndex { get; set; }

        public MdePositionsType PosType { get; set; }

        /// <summary>
        /// Artikelnummer
        /// </summary>
        public string Artikelnummer { get; set; }

        /// <summary>
        /// AuspraegungID
        /// </summary>
        public int AuspraegungID { get; set; }
        /// <summary>
        /// Artikelvariante Text.
        /// null, wenn dieser nicht gefüllt ist.
        /// </summary>
        public string AuspraegungText { get; set; }

        /// <summary>
        /// Alles was für die Anzeige worbereitet wird, soll direkt mit in diese Klasse
        /// </summary>
        public string Bezeichnung1 { get; set; }

        public decimal? Menge { get; set; }

        /// <summary>
        /// Code der Mengeneinheit
        /// </summary>
        public string Mengeneinheit { get; set; }

        /// <summary>
        /// Erfasste Charge oder null, wenn nicht gesetzt
        /// </summary>
        public string Charge { get; set; }

        /// <summary>
        /// Erfasste Seriennummer oder null, wenn nicht gesetzt
        /// </summary>
        public string Seriennummer { get; set; }

        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }

        public string Ladungstraeger { get; set; }

        /// <summary>
        /// A null Menge leaves only a leading space, so Menge 5 with "STK" gives "5 STK", while no
        /// Menge gives " STK".
        /// </summary>
        public string MengeBezeichnung => $"{Menge} {Mengeneinheit}";

        public static IEnumerable<MdeBelegPositionInfoItem> FromMdeBelegPosition(MdeBelegPosition mdePos)
        {
            var all = new List<MdeBelegPositionInfoItem>(); // return List

            // Versandeinheit and Belegjahr stay null when the position has no PaletteItem.
            // Ladungstraeger comes from the first entry flagged IstHauptLadungstraeger, and is
            // null if none is flagged.
            var cloneCore = new MdeBelegPositionInfoItem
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

                Ladungstraeger = mdePos.Ladungstraeger.Find((a) => a.IstHauptLadungstraeger)?.Ladungstraeger
            };

            // A reference with two batches and one serial yields three rows. A batch and a serial
            // never share a row, even within one reference.
            foreach (var referenz in mdePos.Referenzen)
            {
                foreach (var c in referenz.Chargen)
                {
                    // Each row works on a copy, so the core keeps no Charge or Seriennummer and
                    // can be reused for the next item.
                    var clone = cloneCore.Clone();
                    clone.Charge = c.Charge;
                    all.Add(clone);
                }

                foreach (var s in referenz.Serien)
                {
                    var clone = cloneCore.Clone();
                    clone.Seriennummer = s.Seriennummer;
                    all.Add(clone);
                }
            }

            // The core is added only when no reference at all has a batch or serial, so it never
            // appears next to the clones. Empty Referenzen also gives exactly this one row.
            var posReferenzen = mdePos.Referenzen.SelectMany((a) => a.Chargen);
            var mdeReferenzHasNoItems = posReferenzen.Any() == false && mdePos.Referenzen.SelectMany((a) => a.Serien).Any() == false;

            if (mdeReferenzHasNoItems)
            {
                all.Add(cloneCore);
            }

            return all;
        }

        /// <summary>
        /// MemberwiseClone makes a shallow copy. Every property is a value type, enum or string, so
        /// changing a clone's fields leaves the original untouched.
        /// </summary>
        public MdeBelegPositionInfoItem Clone() => MemberwiseClone() as MdeBelegPositionInfoItem;

        /// <summary>
        /// Charge takes priority over Seriennummer, and whitespace-only values count as absent.
        /// Rows built by FromMdeBelegPosition carry at most one of the two.
        /// </summary>
        public string ChargeSerienBezeichnung
        {
            get
            {
                if (!string.IsNullOrWhiteSpace(Charge))
                {
                    return Charge;
                }

                if (!string.IsNullOrWhiteSpace(Seriennummer))
                {
                    return Seriennummer;
                }

                return null;
            }
        }
    }
}
