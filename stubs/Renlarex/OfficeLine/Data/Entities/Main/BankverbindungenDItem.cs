// Stand-in for the Renlarex host: a bank account of an address, a row of ELBELORBankverbindungenD
// (Renlarex.OfficeLine.Data.Entities.Main.BankverbindungenDItem).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class BankverbindungenDItem : EntityItem
    {
        public int ID { get; set; }
        public short Mandant { get; set; }
        public int? Adresse { get; set; }
        public int AdresseValue => Adresse.GetValueOrDefault();
        public int? Attribut { get; set; }
        public int AttributValue => Attribut.GetValueOrDefault();
        public string BLZ { get; set; }
        public string BLZValue => BLZ ?? string.Empty;
        public string Konto { get; set; }
        public string KontoValue => Konto ?? string.Empty;
        public string Matchcode { get; set; }
        public bool ZahlungStandard { get; set; }
        public bool LastschriftStandard { get; set; }
    }
}
