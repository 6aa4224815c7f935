// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.Beleg: a sales or purchasing document: head data, positions, taxes, payment terms (ZKDs), surcharges and scaled discounts.
// Only the members the project reads and writes; they hold what is set.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class Beleg
    {
        public string A0Anrede { get; set; } = string.Empty;
        public string A0Land { get; set; } = string.Empty;
        public string A0Matchcode { get; set; } = string.Empty;
        public string A0Name1 { get; set; } = string.Empty;
        public string A0Name2 { get; set; } = string.Empty;
        public string A0Ort { get; set; } = string.Empty;
        public string A0Postleitzahl { get; set; } = string.Empty;
        public string A0Strasse { get; set; } = string.Empty;
        public string A0Zusatz { get; set; } = string.Empty;
        public string A1Anrede { get; set; } = string.Empty;
        public short A1Besteuerung { get; set; }
        public string A1Land { get; set; } = string.Empty;
        public string A1Name1 { get; set; } = string.Empty;
        public string A1Name2 { get; set; } = string.Empty;
        public string A1Ort { get; set; } = string.Empty;
        public string A1Postleitzahl { get; set; } = string.Empty;
        public string A1Strasse { get; set; } = string.Empty;
        public string A1Zusatz { get; set; } = string.Empty;
        public string A2Anrede { get; set; } = string.Empty;
        public string A2Land { get; set; } = string.Empty;
        public string A2Name1 { get; set; } = string.Empty;
        public string A2Name2 { get; set; } = string.Empty;
        public string A2Ort { get; set; } = string.Empty;
        public string A2Postleitzahl { get; set; } = string.Empty;
        public string A2Strasse { get; set; } = string.Empty;
        public string A2Zusatz { get; set; } = string.Empty;
        public string A3Anrede { get; set; } = string.Empty;
        public string A3Land { get; set; } = string.Empty;
        public string A3Name1 { get; set; } = string.Empty;
        public string A3Name2 { get; set; } = string.Empty;
        public string A3Ort { get; set; } = string.Empty;
        public string A3Postleitzahl { get; set; } = string.Empty;
        public string A3Strasse { get; set; } = string.Empty;
        public string A3Zusatz { get; set; } = string.Empty;
        public string A4Anrede { get; set; } = string.Empty;
        public string A4Land { get; set; } = string.Empty;
        public string A4Name1 { get; set; } = string.Empty;
        public string A4Name2 { get; set; } = string.Empty;
        public string A4Ort { get; set; } = string.Empty;
        public string A4Postleitzahl { get; set; } = string.Empty;
        public string A4Strasse { get; set; } = string.Empty;
        public string A4Zusatz { get; set; } = string.Empty;
        public string Auswertungskennzeichen { get; set; } = string.Empty;
        public bool AutoReverseCharge { get; set; }
        public string Bearbeiter { get; set; } = string.Empty;
        public short Besteuerung { get; set; }
        public short BesteuerungReverseCharge { get; set; }
        public short EKBudgetperiode { get; set; }
        public string EKLieferschein { get; set; } = string.Empty;
        public string EULand { get; set; } = string.Empty;
        public string EUUmsatzsteuerId { get; set; } = string.Empty;
        public string Formularvariante { get; set; } = string.Empty;
        public decimal Fremdwaehrungskurs { get; set; }
        public string Fusstext { get; set; } = string.Empty;
        public string FusstextHtml { get; set; } = string.Empty;
        public string Geschaeftsart { get; set; } = string.Empty;
        public bool HatAbsolutrabatt1 { get; set; }
        public bool HatAbsolutrabatt2 { get; set; }
        public bool HatAbsolutrabatt3 { get; set; }
        public bool HatBruttopreise { get; set; }
        public bool HatVorgangsUpdate { get; set; }
        public string HauptvorgangsMatchcode { get; set; } = string.Empty;
        public int Journal { get; set; }
        public string Kontocode { get; set; } = string.Empty;
        public string Kontogruppe { get; set; } = string.Empty;
        public string Kopftext { get; set; } = string.Empty;
        public string KopftextHtml { get; set; } = string.Empty;
        public string Kostenstelle { get; set; } = string.Empty;
        public string Kostentraeger { get; set; } = string.Empty;
        public string Lieferbedingung { get; set; } = string.Empty;
        public System.DateTime Liefertermin { get; set; }
        public short Lieferwoche { get; set; }
        public string Matchcode { get; set; } = string.Empty;
        public string Memo { get; set; } = string.Empty;
        public short Periode { get; set; }
        public BelegPositionCollection Positionen { get; set; } = new BelegPositionCollection();
        public decimal Rabatt1 { get; set; }
        public decimal Rabatt2 { get; set; }
        public decimal Rabatt3 { get; set; }
        public decimal Rabattbetrag1 { get; set; }
        public decimal Rabattbetrag2 { get; set; }
        public decimal Rabattbetrag3 { get; set; }
        public string Rabatttext1 { get; set; } = string.Empty;
        public string Rabatttext2 { get; set; } = string.Empty;
        public string Rabatttext3 { get; set; } = string.Empty;
        public string Referenznummer { get; set; } = string.Empty;
        public string Referenzzeichen { get; set; } = string.Empty;
        public string Sprache { get; set; } = string.Empty;
        public BelegStaffelrabattCollection Staffelrabatte { get; set; } = new BelegStaffelrabattCollection();
        public BelegSteuerCollection Steuern { get; set; } = new BelegSteuerCollection();
        public Renlarex.OfficeLine.Engine.UserDefinedFieldCollection UserProperties { get; set; } = new Renlarex.OfficeLine.Engine.UserDefinedFieldCollection();
        public string VKAbladestelle { get; set; } = string.Empty;
        public decimal VKGewicht { get; set; }
        public decimal VKGewichtDifferenzbeleg { get; set; }
        public System.DateTime VKGueltigkeitsdauer { get; set; }
        public bool VKIstProvisionUmsatzbezogen { get; set; }
        public bool VKIstProvisionsfaehig { get; set; }
        public decimal VKProvision { get; set; }
        public string VKProvisionsgruppe { get; set; } = string.Empty;
        public decimal VKProvisionssatz { get; set; }
        public string VKRechnungsempfaenger { get; set; } = string.Empty;
        public string VKTour { get; set; } = string.Empty;
        public string VKVertreter { get; set; } = string.Empty;
        public string VKWerkschluessel { get; set; } = string.Empty;
        public string Verkehrszweig { get; set; } = string.Empty;
        public string Versand { get; set; } = string.Empty;
        public string Wkz { get; set; } = string.Empty;
        public bool XmlExport { get; set; }
        public bool XmlIstExportiert { get; set; }
        public BelegZkdCollection ZKDs { get; set; } = new BelegZkdCollection();
        public BelegZuschlagCollection Zuschlaege { get; set; } = new BelegZuschlagCollection();
        /// <summary>Sets the invoice recipient account (VKRechnungsempfaenger) to another account than the customer.</summary>
        public void SetAbweichendesRechnungsKonto(string konto, bool mitAdresse) => VKRechnungsempfaenger = konto;
    }
}
