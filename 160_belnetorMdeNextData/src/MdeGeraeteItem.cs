/*
 * Maps a row of abaMDEGeraete keyed by MachineID and AppName, so one machine has a row per app.
 * Each row records AppVersion, Bearbeiter, DatumLetzteAnmeldung, MdeKennzeichenLetzteVerwendung
 * and IpAddress.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMDEGeraete")]
    public class MDEGeraeteItem
    {
        [Key]
        public string MachineID { get; set; } = "";
        [Key]
        public string AppName { get; set; } = "";
        public string? AppVersion { get; set; }
        public string? Bearbeiter { get; set; }
        public DateTime? DatumLetzteAnmeldung { get; set; }
        public string? MdeKennzeichenLetzteVerwendung { get; set; }
        public string? IpAddress { get; set; }

        public MDEGeraeteItem Clone()
        {
            return (MDEGeraeteItem)MemberwiseClone();
        }
    }
}
