/*
 * Maps a row of abaMdePruefungen keyed by PruefID. Its short flag columns store -1 for true and 0
 * for false, and each is paired with an unmapped bool view. Four flags are non-nullable, while
 * PruefungAufMdeGeraet is nullable and its view keeps null as a third state.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdePruefungen")]
    public class MdePruefungenItem
    {
        [Key]
        public int PruefID { get; set; }
        public string? PruefBezeichnung { get; set; }
        public int AnzeigeIndex { get; set; }
        public string? BelegKennzeichen { get; set; }
        public short IstEinkauf { get; set; }
        [SqlIgnoreProperty]
        public bool IstEinkaufBool { get => (IstEinkauf == -1); set {if (value == true) IstEinkauf = -1; else IstEinkauf = 0;}}
        public short IstVerkauf { get; set; }
        [SqlIgnoreProperty]
        public bool IstVerkaufBool { get => (IstVerkauf == -1); set {if (value == true) IstVerkauf = -1; else IstVerkauf = 0;}}
        public short IstWarnung { get; set; }
        [SqlIgnoreProperty]
        public bool IstWarnungBool { get => (IstWarnung == -1); set {if (value == true) IstWarnung = -1; else IstWarnung = 0;}}
        public string? MeldungsText { get; set; }
        public short Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool { get => (Aktiv == -1); set {if (value == true) Aktiv = -1; else Aktiv = 0;}}
        public short? PruefungAufMdeGeraet { get; set; }
        /// <summary>
        /// Null reads as null, -1 as true and any other value as false, and assigning null stores
        /// null. Example: a stored 1 reads as false, and setting true then writes -1.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? PruefungAufMdeGeraetBool { get => (PruefungAufMdeGeraet == null ? null : (PruefungAufMdeGeraet ?? -1) == -1); set { if (value == null) PruefungAufMdeGeraet = null; else if ((bool)value == true) PruefungAufMdeGeraet = -1; else PruefungAufMdeGeraet = 0;
            } }

        public MdePruefungenItem Clone()
        {
            return (MdePruefungenItem)MemberwiseClone();
        }
    }
}
