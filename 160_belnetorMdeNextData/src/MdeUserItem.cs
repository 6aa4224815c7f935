/*
 * Maps a row of abaMdeUser keyed by UserName, pairing short flag columns with unmapped bool views
 * in which -1 means true. Clone returns a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeUser")]
    public class MdeUserItem
    {
        [Key]
        public string UserName { get; set; } = "";
        public string? Description { get; set; }
        public string? EMail { get; set; }
        public string? Password { get; set; }
        public string? Mitarbeiternummer { get; set; }
        public short? IstWartung { get; set; }
        /// <summary>
        /// IstWartung is nullable, but this view reads null as false and its setter never writes
        /// null, so reading a null and writing it back stores 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstWartungBool { get => (IstWartung == -1); set {if (value == true) IstWartung = -1; else IstWartung = 0;}}
        public short Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool { get => (Aktiv == -1); set {if (value == true) Aktiv = -1; else Aktiv = 0;}}
        public string? Sprache { get; set; }
        public short? Geschaeftsjahr { get; set; }
        public string? Kartennummer { get; set; }
        public short? AutoAnmeldungModus { get; set; }
        /// <summary>
        /// This view keeps null: null reads as null, -1 as true and other values as false.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? AutoAnmeldungModusBool { get => (AutoAnmeldungModus == null ? null : (AutoAnmeldungModus ?? -1) == -1); set { if (value == null) AutoAnmeldungModus = null; else if ((bool)value == true) AutoAnmeldungModus = -1; else AutoAnmeldungModus = 0;
            } }
        public short? Handmodus { get; set; }
        public string? Standort { get; set; }
        /// <summary>
        /// AutoAbmeldungModus uses the AutoAnmeldungModusEnum type, unlike the short
        /// AutoAnmeldungModus above.
        /// </summary>
        public AutoAnmeldungModusEnum AutoAbmeldungModus { get; set; }
        public short AutoAbmeldungMinutes { get; set; }

        public MdeUserItem Clone()
        {
            return (MdeUserItem)MemberwiseClone();
        }
    }
}
