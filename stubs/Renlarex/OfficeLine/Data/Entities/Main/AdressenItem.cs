// Stand-in for the Renlarex host: an address, a row of ELBELORAdressen (Renlarex.OfficeLine.Data.Entities.Main.AdressenItem).
using System;
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AdressenItem : EntityItem
    {
        public int Adresse { get; set; }
        public short Mandant { get; set; }
        public string Name1 { get; set; }
        public string Sprache { get; set; }
        public string Name1Value => Name1 ?? string.Empty;
        public string SpracheValue => Sprache ?? string.Empty;
        public string LieferStrasse { get; set; }
        public string LieferStrasseValue => LieferStrasse ?? string.Empty;
        public string LieferPLZ { get; set; }
        public string LieferPLZValue => LieferPLZ ?? string.Empty;
        public string LieferOrt { get; set; }
        public string LieferOrtValue => LieferOrt ?? string.Empty;
        public string Anrede { get; set; }
        public string Name2 { get; set; }
        public string LieferZusatz { get; set; }
        public string LieferLand { get; set; }
        public string LieferLandValue => LieferLand ?? string.Empty;
        public string Matchcode { get; set; }
        public string EMail { get; set; }
        public string EMailValue => EMail ?? string.Empty;
        public short? Kategorie { get; set; }
        public DateTime? Erstkontakt { get; set; }
        public string PostOrt { get; set; }
        // the rest of the postal address (019 takes it when its postcode or city is filled)
        public string PostPLZ { get; set; }
        public string PostStrasse { get; set; }
        public string PostZusatz { get; set; }
        public string PostLand { get; set; }
        // the form of 097
        public string AnredeValue => Anrede ?? string.Empty;
        public string Name2Value => Name2 ?? string.Empty;
        public string LieferZusatzValue => LieferZusatz ?? string.Empty;
    }
}
