// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.MainEntities (GenericDevice.Entities): the
// entity access of the company database: its adapter (the device) and the entity repositories the project calls.
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class MainEntities
    {
        public MainEntities(GenericDevice device)
        {
            Adapter = device;
            ArtikelStueckliste = new ArtikelStuecklisteRepository(device);
            IVBelege = new EntityTable<IVBelegeItem>(device, "KHKIVBelege", "Jahr", "Mandant", "ZaehllisteID");
            IVBelegePositionen = new IVBelegePositionenRepository(device);
            Lagerplaetze = new EntityTable<LagerplaetzeItem>(device, "ELBELORLagerplaetze", "PlatzID", "Mandant");
            Artikel = new PpsRessourcenTable<ArtikelItem, ArtikelSet>(device, "ELBELORArtikel", "Artikelnummer", "Mandant");
            ArtikelVarianten = new EntityTable<ArtikelVariantenItem>(device, "ELBELORArtikelVarianten", "Artikelnummer", "Mandant", "AuspraegungID");
            Lagerorte = new EntityTable<LagerorteItem>(device, "ELBELORLagerorte", "Mandant", "Lagerkennung");
            VKBelege = new PpsRessourcenTable<VKBelegeItem, VKBelegeSet>(device, "KHKVKBelege", "BelID", "Mandant");
            EKBelege = new PpsRessourcenTable<EKBelegeItem, EKBelegeSet>(device, "KHKEKBelege", "Mandant", "BelID");
            Druckbelege = new EntityTable<DruckbelegeItem>(device, "ELBELORDruckbelege", "Druckbeleg", "Typ");
            DruckbelegeD = new EntityTable<DruckbelegeDItem>(device, "ELBELORDruckbelegeD", "Druckbeleg", "Typ");
            DruckbelegeA = new EntityTable<DruckbelegeAItem>(device, "ELBELORDruckbelegeA", "Druckbeleg", "Typ");
            DruckbelegeKennzeichen = new EntityTable<DruckbelegeKennzeichenItem>(device, "ELBELORDruckbelegeKennzeichen", "Mandant", "BelID", "Typ", "Druckbeleg");
            DruckprozesseBelegarten = new EntityTable<DruckprozesseBelegartenItem>(device, "ELBELORDruckprozesseBelegarten", "Druckprozess", "Typ", "Belegkennzeichen", "Formularvariante");
            VKBelegarten = new VKBelegartenTable(device);
            EKBelegarten = new EKBelegartenTable(device);
            Kontokorrent = new EntityTable<KontokorrentItem>(device, "ELBELORKontokorrent", "Kto", "Mandant");
            Adressen = new EntityTable<AdressenItem>(device, "ELBELORAdressen", "Adresse", "Mandant");
            BankverbindungenD = new EntityTable<BankverbindungenDItem>(device, "ELBELORBankverbindungenD", "ID", "Mandant");
            ArtikelLieferant = new EntityTable<ArtikelLieferantItem>(device, "ELBELORArtikelLieferant", "Lieferant", "Artikelnummer", "Mandant", "AuspraegungID");
            // the key order of the host's GetItem: purchase (Mandant, VorID), sales (VorID, Mandant) (074)
            EKVorgaenge = new EntityTable<EKVorgaengeItem>(device, "KHKEKVorgaenge", "Mandant", "VorID");
            VKVorgaenge = new EntityTable<VKVorgaengeItem>(device, "KHKVKVorgaenge", "VorID", "Mandant");
            Dispostapel = new EntityTable<DispostapelItem>(device, "ELBELORDispoStapel", "Stapelkennung", "Stapeltyp", "Mandant");
            DispostapelPositionen = new EntityTable<DispostapelPositionenItem>(device, "ELBELORDispoStapelPositionen", "ID", "Mandant");
            Mandanten = new EntityTable<MandantenItem>(device, "ELBELORMandanten", "Mandant", "Eigenschaft", "Jahr", "PartnerId");
            VKBelegeStuecklisten = new VKBelegeStuecklistenTable(device);
            USysSecurityUser = new EntityTable<USysSecurityUserItem>(device, "USysSecurityUser", "UserName");
            VariantenAnzeigeTexte = new EntityTable<VariantenAnzeigeTexteItem>(device, "ELBELORVariantenAnzeigeTexte", "AuspraegungID", "Mandant");
            Lagerbewegungsarten = new LagerbewegungsartenTable(device);
            ArtikelKunden = new EntityTable<ArtikelKundenItem>(device, "ELBELORArtikelKunden", "Kunde", "Artikelnummer", "Mandant", "AuspraegungID");
            Adressenverweise = new EntityTable<AdressenverweiseItem>(device, "ELBELORAdressenVerweise", "Mandant", "Adresse", "Kategorie");
            Lagerplatzbuchungen = new EntityTable<LagerplatzbuchungenItem>(device, "ELBELORLagerplatzbuchungen", "BuchungsID", "Mandant");
            MandantenPerioden = new EntityTable<MandantenPeriodenItem>(device, "ELBELORMandantenPerioden", "Mandant", "PeriodeGesamt");
            // the key order of 097's GetItem: feedback, batch, company
            PpsRueckmeldungen = new EntityTable<PpsRueckmeldungenItem>(device, "ELBELORPpsRueckmeldungen", "RueckmeldungID", "BatchID", "Mandant");
            PpsFaBelege = new EntityTable<PpsFaBelegeItem>(device, "ELBELORPpsFaBelege", "BelID", "Mandant");
            PpsFaBelegePositionen = new EntityTable<PpsFaBelegePositionenItem>(device, "ELBELORPpsFaBelegePositionen", "BelPosID", "BelID", "Mandant");
            PpsFaBelegeAGPositionen = new EntityTable<PpsFaBelegeAGPositionenItem>(device, "ELBELORPpsFaBelegeAGPositionen", "BelAGPosID", "Mandant");
            PpsArbeitsgaenge = new EntityTable<PpsArbeitsgaengeItem>(device, "ELBELORPpsArbeitsgaenge", "Arbeitsgangnummer", "Mandant");
            PpsArbeitsplaetze = new EntityTable<PpsArbeitsplaetzeItem>(device, "ELBELORPpsArbeitsplaetze", "Arbeitsplatznummer", "Mandant");
            // price and discount lists with their articles (057)
            Preislisten = new EntityTable<PreislistenItem>(device, "ELBELORPreislisten", "Mandant", "ID");
            Rabattlisten = new EntityTable<RabattlistenItem>(device, "ELBELORRabattlisten", "Mandant", "ID");
            PreislistenArtikel = new PreislistenArtikelTable(device);
            RabattlistenArtikel = new RabattlistenArtikelTable(device);
            PpsRessourcenkopf = new PpsRessourcenTable<PpsRessourcenkopfItem, PpsRessourcenkopfSet>(device, "ELBELORPpsRessourcenKopf", "Mandant", "Artikelnummer", "Variante", "AuspraegungID");
            Chargen = new PpsRessourcenTable<ChargenItem, ChargenSet>(device, "ELBELORChargen", "Mandant", "Artikel", "AuspraegungID", "Charge");
            PpsRessourcenPositionen = new PpsRessourcenTable<PpsRessourcenPositionenItem, PpsRessourcenPositionenSet>(device, "ELBELORPpsRessourcenPositionen", "Mandant", "Artikelnummer", "Variante", "AuspraegungIDKopf", "Position");
            VKBelegePositionen = new VKBelegePositionenRepository(device);
            EKBelegePositionen = new EKBelegePositionenRepository(device);
            VKBelegePositionenChargen = new VKBelegePositionenChargenRepository(device);
            EKBelegePositionenChargen = new EKBelegePositionenChargenRepository(device);
            Ansprechpartner = new EntityTable<AnsprechpartnerItem>(device, "ELBELORAnsprechpartner", "Nummer", "Mandant");
            AnsprechpartnerZuordnung = new EntityTable<AnsprechpartnerZuordnungItem>(device, "ELBELORAnsprechpartnerZuordnung", "Adresse", "Typ", "Mandant");
            AdressenBelegartenKommunikation = new EntityTable<AdressenBelegartenKommunikationItem>(device, "ELBELORAdressenBelegartenKommunikation", "Adresse", "TypBelegart", "Mandant");
            AdressenBelegartenEMailZuordnung = new EntityTable<AdressenBelegartenEMailZuordnungItem>(device, "ELBELORAdressenBelegartenEMailZuordnung", "Mandant", "ID");
            Gruppen = new GruppenTable(device);
            EmailTexte = new EntityTable<EmailTexteItem>(device, "ELBELOREmailTexte", "Benutzer", "Sprache", "Belegart", "Mandant");
            // 101
            PpsDispostapel = new EntityTable<PpsDispostapelItem>(device, "ELBELORPpsDispoStapel", "Stapelkennung", "Mandant");
            PpsDispostapelPositionen = new EntityTable<PpsDispostapelPositionenItem>(device, "ELBELORPpsDispoStapelPositionen", "ID", "Mandant");
            DispostapelPositionenVerursacher = new PpsRessourcenTable<DispostapelPositionenVerursacherItem, DispostapelPositionenVerursacherSet>(device, "ELBELORDispoStapelPositionenVerursacher", "Verursachertyp", "DispoPosID", "DispoPosTyp", "VerursacherID", "VerursacherSubID", "Mandant");
            EKBelegePositionenBedarfVerursacher = new PpsRessourcenTable<EKBelegePositionenBedarfVerursacherItem, EKBelegePositionenBedarfVerursacherSet>(device, "ELBELOREKBelegePositionenBedarfVerursacher", "Mandant", "BelPosID", "VerursacherID", "Verursachertyp");
            PpsFaBelegeBedarfVerursacher = new PpsRessourcenTable<PpsFaBelegeBedarfVerursacherItem, PpsFaBelegeBedarfVerursacherSet>(device, "ELBELORPpsFaBelegeBedarfVerursacher", "Mandant", "BelID");
            VKVorgaengePositionen = new EntityTable<VKVorgaengePositionenItem>(device, "ELBELORVKVorgaengePositionen", "VorPosID", "Mandant");
            // an article's descriptions in a language (019)
            ArtikelBezeichnung = new EntityTable<ArtikelBezeichnungItem>(device, "ELBELORArtikelBezeichnung", "Artikelnummer", "Mandant", "Sprache");
        }

        public GenericDevice Adapter { get; }
        public EntityTable<VariantenAnzeigeTexteItem> VariantenAnzeigeTexte { get; }
        public ArtikelStuecklisteRepository ArtikelStueckliste { get; }
        public EntityTable<IVBelegeItem> IVBelege { get; }
        public IVBelegePositionenRepository IVBelegePositionen { get; }
        public EntityTable<LagerplaetzeItem> Lagerplaetze { get; }
        public EntityTable<BankverbindungenDItem> BankverbindungenD { get; }
        public PpsRessourcenTable<ArtikelItem, ArtikelSet> Artikel { get; }
        public EntityTable<ArtikelVariantenItem> ArtikelVarianten { get; }
        public EntityTable<LagerorteItem> Lagerorte { get; }
        public PpsRessourcenTable<VKBelegeItem, VKBelegeSet> VKBelege { get; }
        public PpsRessourcenTable<EKBelegeItem, EKBelegeSet> EKBelege { get; }
        public EntityTable<DruckbelegeItem> Druckbelege { get; }
        public EntityTable<DruckbelegeDItem> DruckbelegeD { get; }
        public EntityTable<DruckbelegeAItem> DruckbelegeA { get; }
        public EntityTable<DruckbelegeKennzeichenItem> DruckbelegeKennzeichen { get; }
        public EntityTable<DruckprozesseBelegartenItem> DruckprozesseBelegarten { get; }
        public VKBelegartenTable VKBelegarten { get; }
        public EKBelegartenTable EKBelegarten { get; }
        public EntityTable<KontokorrentItem> Kontokorrent { get; }
        public EntityTable<AdressenItem> Adressen { get; }
        public EntityTable<ArtikelLieferantItem> ArtikelLieferant { get; }
        public EntityTable<EKVorgaengeItem> EKVorgaenge { get; }
        public EntityTable<VKVorgaengeItem> VKVorgaenge { get; }
        public EntityTable<DispostapelItem> Dispostapel { get; }
        public EntityTable<DispostapelPositionenItem> DispostapelPositionen { get; }
        public EntityTable<MandantenItem> Mandanten { get; }
        public VKBelegeStuecklistenTable VKBelegeStuecklisten { get; }
        public EntityTable<USysSecurityUserItem> USysSecurityUser { get; }
        public EntityTable<MandantenPeriodenItem> MandantenPerioden { get; }
        public EntityTable<PpsFaBelegeItem> PpsFaBelege { get; }
        public EntityTable<PpsFaBelegePositionenItem> PpsFaBelegePositionen { get; }
        public EntityTable<PpsFaBelegeAGPositionenItem> PpsFaBelegeAGPositionen { get; }
        public EntityTable<PpsArbeitsgaengeItem> PpsArbeitsgaenge { get; }
        public EntityTable<PpsArbeitsplaetzeItem> PpsArbeitsplaetze { get; }
        public EntityTable<PreislistenItem> Preislisten { get; }
        public EntityTable<RabattlistenItem> Rabattlisten { get; }
        public PreislistenArtikelTable PreislistenArtikel { get; }
        public RabattlistenArtikelTable RabattlistenArtikel { get; }
        public PpsRessourcenTable<PpsRessourcenkopfItem, PpsRessourcenkopfSet> PpsRessourcenkopf { get; }
        public PpsRessourcenTable<PpsRessourcenPositionenItem, PpsRessourcenPositionenSet> PpsRessourcenPositionen { get; }
        public EntityTable<LagerplatzbuchungenItem> Lagerplatzbuchungen { get; }
        public EntityTable<ArtikelKundenItem> ArtikelKunden { get; }
        public LagerbewegungsartenTable Lagerbewegungsarten { get; }
        public EntityTable<AdressenverweiseItem> Adressenverweise { get; }
        public VKBelegePositionenRepository VKBelegePositionen { get; }
        public EKBelegePositionenRepository EKBelegePositionen { get; }
        public VKBelegePositionenChargenRepository VKBelegePositionenChargen { get; }
        public EKBelegePositionenChargenRepository EKBelegePositionenChargen { get; }
        public EntityTable<AnsprechpartnerItem> Ansprechpartner { get; }
        public EntityTable<AnsprechpartnerZuordnungItem> AnsprechpartnerZuordnung { get; }
        public EntityTable<AdressenBelegartenKommunikationItem> AdressenBelegartenKommunikation { get; }
        public EntityTable<AdressenBelegartenEMailZuordnungItem> AdressenBelegartenEMailZuordnung { get; }
        public EntityTable<EmailTexteItem> EmailTexte { get; }
        public GruppenTable Gruppen { get; }
        public EntityTable<PpsDispostapelItem> PpsDispostapel { get; }
        public EntityTable<PpsDispostapelPositionenItem> PpsDispostapelPositionen { get; }
        public PpsRessourcenTable<DispostapelPositionenVerursacherItem, DispostapelPositionenVerursacherSet> DispostapelPositionenVerursacher { get; }
        public PpsRessourcenTable<EKBelegePositionenBedarfVerursacherItem, EKBelegePositionenBedarfVerursacherSet> EKBelegePositionenBedarfVerursacher { get; }
        public PpsRessourcenTable<PpsFaBelegeBedarfVerursacherItem, PpsFaBelegeBedarfVerursacherSet> PpsFaBelegeBedarfVerursacher { get; }
        public EntityTable<VKVorgaengePositionenItem> VKVorgaengePositionen { get; }
        public PpsRessourcenTable<ChargenItem, ChargenSet> Chargen { get; }
        public EntityTable<ArtikelBezeichnungItem> ArtikelBezeichnung { get; }
        public EntityTable<PpsRueckmeldungenItem> PpsRueckmeldungen { get; }
    }
}
