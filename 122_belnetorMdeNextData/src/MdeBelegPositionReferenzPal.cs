using belnetor.Extensions.Data;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// One pallet of a reference line. Key values and MdeBelPosPalID are assigned by
    /// MdeBelegPositionReferenz.UpdateKeys; its packages are in Collies.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenReferenzPal", "MDE-BelegpositionPalette")]
    public class MdeBelegPositionReferenzPal : UserDefinedFieldEntityBase
    {
        #region Table Members
        /// <summary>
        /// Gescannte Position einer Quell-Transportbeleg-Palette bzw. des zu bildenden Transportbelegs.
        /// </summary>
        [SqlIgnoreProperty]
        public PalettenPosItem PalettePosItem { get; set; }

        /// <summary>
        /// Gescannter Palette.
        /// </summary>
        [SqlIgnoreProperty]
        public PalettenItem PaletteItem { get; private set; }

        /// <summary>
        /// palPos must not be null; it is read after SetPalette has run, so a null here throws with
        /// the pallet fields already changed.
        /// </summary>
        public void SetPalettePosition(PalettenItem pal, PalettenPosItem palPos)
        {
            SetPalette(pal);
            StID = palPos.StID;
            PalettePosItem = palPos;
        }

        public void SetPalette(PalettenItem pal)
        {
            // Passing null clears the pallet link by setting Versandeinheit and Belegjahr to 0.
            if (pal != null)
            {
                Versandeinheit = pal.Versandeinheit;
                Belegjahr = pal.Belegjahr;
                PaletteItem = pal;
            }
            else
            {
                Versandeinheit = 0;
                Belegjahr = 0;
                PaletteItem = null;
            }
        }

        #region Column Properties
        [Key]
        public short Mandant { get; set; }

        /// <summary>
        /// Kennung des Mobilen Datenerfassungsgerätes
        /// </summary>
        [Key]
        public string MachineID { get; set; }

        /// <summary>
        /// Aufsteigende SessionID, je MachineID (Tablet/Scanner)
        /// </summary>
        [Key]
        public int SessionID { get; set; }

        /// <summary>
        /// MDE-Beleg-Id (BelId)
        /// </summary>
        [Key]
        public long MdeBelID { get; set; }

        /// <summary>
        /// MDE-Belegposition-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosID { get; set; }

        /// <summary>
        /// MDE-Belegposition-Palette-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosPalID { get; set; }

        /// <summary>
        /// Ziel/Ausgangs-Belegposition (BelPosId)
        /// </summary>
        [Key]
        public int ReferenzBelPosID { get; set; }

        /// <summary>
        /// Aufsteigende Subposition im HEADER, siehe auch: Wert -1 bei RM Sumpenposition!
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }

        /// <summary>
        /// Set together with Belegjahr by SetPalette.
        /// </summary>
        public long Versandeinheit { get; set; }

        public short Belegjahr { get; set; }

        /// <summary>
        /// Palettenposition-BelPos-STID
        /// </summary>
        public int StID { get; set; }

        /// <summary>
        /// Referenz/Eingangs-Palettenposition-BelPos-STID. Diese Information wird bei der Verbuchung verwendet, um ggf. die Referenzmenge zu reduzieren, wenn die Palette komplett entnommen wird.
        /// </summary>
        public int ReferenzStID { get; set; }

        /// <summary>
        /// Menge, ggf. in Verpackungseinheit.
        /// </summary>
        public decimal? Menge { get; set; }

        /// <summary>
        /// Menge in Artikelbasis
        /// </summary>
        public decimal? MengeBasis { get; set; }

        /// <summary>
        /// Gescannt mit der Versandeinheit.
        /// </summary>
        public long? GescanntMitVersandeinheit { get; set; }

        /// <summary>
        /// Gescannt mit dem Belegjahr.
        /// </summary>
        public short? GescanntMitBelegJahr { get; set; }

        public decimal Bruttogewicht { get; set; }

        public decimal Nettogewicht { get; set; }

        public decimal Taragewicht { get; set; }

        public decimal Laenge { get; set; }

        public decimal Breite { get; set; }

        public decimal Hoehe { get; set; }

        /// <summary>
        /// Anzahl Versandeinheiten bei Palette bzw. Petling bei Colli
        /// </summary>
        public int AnzahlLagen { get; set; }

        /// <summary>
        /// Kartons je Palettenlage, bzw. Inhalt je Colli
        /// </summary>
        public int AnzahlIEKartonProLage { get; set; }

        /// <summary>
        /// Präpack-Erfassungs-Container.
        /// Noch nicht Bestandteil des Erfassungs-Server-Contexts.
        /// </summary>
        public string BatchId { get; set; }
        #endregion

        /// <summary>
        /// Not a column; saved as MdeBelegPositionReferenzPalColli rows, which UpdateKeys ties to
        /// this pallet through MdeBelPosPalID.
        /// </summary>
        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenzPalColli> Collies { get; set; } = new List<MdeBelegPositionReferenzPalColli>();
        #endregion

        public MdeBelegPositionReferenzPal Clone()
        {
            // The package list is copied item by item, but PaletteItem and PalettePosItem are
            // still shared with the original.
            MdeBelegPositionReferenzPal rm = (MdeBelegPositionReferenzPal)MemberwiseClone();
            rm.Collies = new List<MdeBelegPositionReferenzPalColli>();
            foreach (var coll in Collies) rm.Collies.Add(coll.Clone());

            return rm;
        }

        public override string UserDefinedFieldsClassName => "MDE-BelegpositionPalette";
    }
}
