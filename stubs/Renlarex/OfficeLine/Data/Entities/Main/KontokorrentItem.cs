// Stand-in for the Renlarex host: a customer/supplier account, a row of ELBELORKontokorrent (Renlarex.OfficeLine.Data.Entities.Main.KontokorrentItem).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class KontokorrentItem : EntityItem
    {
        public string Kto { get; set; }
        public short? KtoTyp { get; set; }
        /// <summary>The account's collective-account setting (124).</summary>
        public short? Sammelkto { get; set; }
        public short Mandant { get; set; }
        public string Matchcode { get; set; }
        public int? Adresse { get; set; }
        public bool IstGesperrt { get; set; }
        public short? Besteuerung { get; set; }
        public string EULand { get; set; }
        public string EUUStID { get; set; }
        public short? Erloescode { get; set; }
        public string WKz { get; set; }
        public int AdresseValue => Adresse.GetValueOrDefault();
        /// <summary>Prices of the account are gross prices (ERP flag -1/0).</summary>
        public bool Preiskennzeichen { get; set; }
        public string Gruppe { get; set; }
        public string GruppeValue => Gruppe ?? string.Empty;
        public string KtoArt { get; set; }
        public string KtoArtValue => KtoArt ?? string.Empty;
        public string Rechnungskreis { get; set; }
        public string RechnungskreisValue => Rechnungskreis;
    }
}
