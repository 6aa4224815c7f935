/*
 * Collects the fixed values the Zusatzkosten code shares in one static class: database table
 * names, user field names, keys for stored properties, unit and allocation labels, group type
 * numbers, contract and reference type codes, and security settings. It also fixes, through the
 * enum and the read-only property, which of three save modes applies to document references. The
 * nested structs hold only const members and act as named groups, so callers write
 * ZkConst.TabellenNamen.X and never need an instance. Because these are const fields, the compiler
 * copies their values into every assembly that uses them, so any changed value takes effect only
 * after those assemblies are rebuilt.
 */
namespace belnetor.Sage100.Wawi.Zusatzkosten
{
   public static class ZkConst
   {
      /// <summary>
      /// The explicit values start at 1 and there is no member for 0, so
      /// default(SaveZkReferenzenSpeichermodus) or an unset field holds 0, which matches no named
      /// mode.
      /// </summary>
      public enum SaveZkReferenzenSpeichermodus : int
      {
         SaveZkReferenzenInGarritixBelegSave = 1,
         SaveZkReferenzenInGarritixBelegBeforeSave = 2,
         SaveZkReferenzenInAbfCommonMethod = 3
      }

      /// <summary>
      /// The property has no setter and its initializer runs once, so the mode cannot be switched
      /// at runtime. Choosing another mode means editing this initializer, which now picks value 3.
      /// </summary>
      public static SaveZkReferenzenSpeichermodus SaveZkReferenzenSpeichermodusBelege { get; } = ZkConst.SaveZkReferenzenSpeichermodus.SaveZkReferenzenInAbfCommonMethod;

      /// <summary>
      /// The two strings are identical except for the EK or VK inside the parentheses, and they
      /// contain spaces and parentheses, so compare them as exact literals.
      /// </summary>
      public struct Semaphoren
      {
         public const string BelegEk = "Beleg (EK)";
         public const string BelegVk = "Beleg (VK)";
      }


      /// <summary>
      /// The constant names do not always spell the table names: the values write EK and VK in
      /// capitals where the names use Ek and Vk. Search the code base by the string value, not by
      /// the constant name.
      /// </summary>
      public struct TabellenNamen
      {
         public const string AbaZusatzkostenArten = "abaZusatzkostenArten";

         public const string AbaZusatzkostenBereiche = "abaZusatzkostenBereiche";
         public const string AbaZusatzkostenBereicheBelegarten = "abaZusatzkostenBereicheBelegarten";
         public const string AbaZusatzkostenBereicheLieferbedingungen = "abaZusatzkostenBereicheLieferbedingungen";
         public const string AbaZusatzkostenBereicheVersandarten = "abaZusatzkostenBereicheVersandarten";

         public const string AbaZusatzkostenKonto = "abaZusatzkostenKonto";
         public const string AbaZusatzkostenKontoArtikel = "abaZusatzkostenKontoArtikel";

         public const string AbaZusatzkostenKreditorZonen = "abaZusatzkostenKreditorZonen";
         public const string AbaZusatzkostenKreditorZonenPlz = "abaZusatzkostenKreditorZonenPlz";
         public const string AbaZusatzkostenKreditorZonenPreislisten = "abaZusatzkostenKreditorZonenPreislisten";
         public const string AbaZusatzkostenKreditorZonenPreislistenPos = "abaZusatzkostenKreditorZonenPreislistenPos";

         public const string AbaEkBelegeZusatzkosten = "abaEKBelegeZusatzkosten";
         public const string AbaArchivEkBelegeZusatzkosten = "abaArchivEKBelegeZusatzkosten";

         public const string AbaVkBelegeZusatzkosten = "abaVKBelegeZusatzkosten";
         public const string AbaArchivVkBelegeZusatzkosten = "abaArchivVKBelegeZusatzkosten";

         public const string AbaEkBelegeZusatzkostenSplit = "abaEKBelegeZusatzkostenSplit";
         public const string AbaArchivEkBelegeZusatzkostenSplit = "abaArchivEKBelegeZusatzkostenSplit";

         public const string AbaVkBelegeZusatzkostenSplit = "abaVKBelegeZusatzkostenSplit";
         public const string AbaArchivVkBelegeZusatzkostenSplit = "abaArchivVKBelegeZusatzkostenSplit";

         public const string AbaZusatzkostenRueckstellungen = "abaZusatzkostenRueckstellungen";
         /// <summary>
         /// Both this constant and the one below pair a table name with the same name prefixed by a
         /// lowercase t. The two strings are separate constants, so a rename has to touch both.
         /// </summary>
         public const string TAbaZusatzkostenRueckstellungen = "tAbaZusatzkostenRueckstellungen";

         public const string AbaZusatzkostenRueckstellungsBuchungen = "abaZusatzkostenRueckstellungsBuchungen";
         public const string TAbaZusatzkostenRueckstellungsBuchungen = "tAbaZusatzkostenRueckstellungsBuchungen";

         /// <summary>
         /// The value shortens Zuordnung to Zrdng in all four temporary table names here and below,
         /// so it is not derived from the constant name.
         /// </summary>
         public const string AbaTmpZusatzkostenBelegZuordnungChargen = "abaTmpZusatzkostenBelegZrdngChargen";
         public const string AbaTmpZusatzkostenBelegZuordnungChargenSitzungen = "abaTmpZusatzkostenBelegZrdngChargenSitzungen";

         public const string AbaTmpZusatzkostenBelegZuordnungPps = "abaTmpZusatzkostenBelegZrdngPps";
         public const string AbaTmpZusatzkostenBelegZuordnungPpsSitzungen = "abaTmpZusatzkostenBelegZrdngPpsSitzungen";

         public const string AbaFaBelegeZusatzkosten = "abaFaBelegeZusatzkosten";

         public const string Rahmenvertrag = "ELBELORRahmenvertrag";

         public const string Kontokorrent = "ELBELORKontokorrent";

         public const string Buchungserfassung = "ELBELORBuchungserfassung";
         public const string BuchungserfassungSitzungen = "ELBELORBuchungserfassungSitzungen";

         public const string AbaVersandarten = "abaVersandarten";

         /// <summary>
         /// These constants start with Elbelor, but their values start with KHK. The prefix in the
         /// name is not part of the table name.
         /// </summary>
         public const string ElbelorEkBelegarten = "KHKEKBelegarten";
         public const string ElbelorVkBelegarten = "KHKVKBelegarten";

         public const string ElbelorEkBelege = "KHKEKBelege";
         public const string ElbelorEkBelegePositionen = "KHKEKBelegePositionen";
         public const string ElbelorEkBelegePositionenChargen = "KHKEKBelegePositionenChargen";

         public const string ElbelorVkBelege = "KHKVKBelege";
         public const string ElbelorVkBelegePositionen = "KHKVKBelegePositionen";
         public const string ElbelorVkBelegePositionenChargen = "KHKVKBelegePositionenChargen";
      }


      public struct Tan
      {
         /// <summary>
         /// The value matches Benutzerfelder.Buchungserfassung.UserZusatzkostenErfassungId apart
         /// from the USER_ prefix and a lowercase first letter, so the two must not be swapped.
         /// </summary>
         public const string AbaZusatzkostenErfassungId = "abaZusatzkostenErfassungID";
      }


      public struct BenutzerfelderKlassen
      {
         public const string Rahmenvertrag = "Rahmenvertrag";
         public const string Charge = "Charge";
      }


      /// <summary>
      /// Every user field name in these nested groups starts with USER_, and each group is named
      /// after the record type whose fields it lists.
      /// </summary>
      public struct Benutzerfelder
      {
         public struct Artikel
         {
            public const string UserIstPalettenArtikel = "USER_IstPalettenArtikel";
         }

         public struct Belegart
         {
            public const string UserZusatzkostenModus = "USER_ZusatzkostenModus";
            public const string UserZusatzkostenWirkung = "USER_ZusatzkostenWirkung";
            public const string UserZusatzkostenRueckstellungenModus = "USER_ZusatzkostenRueckstellungenModus";
         }

         public struct Belegposition
         {
            /// <summary>
            /// The value writes ZusatzKosten with a capital K, unlike the constant name and the
            /// other fields, so it has to be matched exactly as written.
            /// </summary>
            public const string UserBelposZusatzkostenGesamtEw = "USER_ZusatzKostenGesamtEW";
            public const string UserBelposGesamtEwFibu = "USER_GesamtpreisInternEwFibu";

            public const string UserRavId = "USER_RavID";
            public const string UserRavBelposId = "USER_RavBelPosID";
         }

         public struct Buchungserfassung
         {
            public const string UserZusatzkostenErfassungId = "USER_ZusatzkostenErfassungID";
         }

         public struct Rahmenvertrag
         {
            /// <summary>
            /// These are composite format strings with a {0} slot. For example,
            /// string.Format(UserRavZusatzkostenX0Betrag, 2) yields USER_Zk2Betrag, so one constant
            /// covers every numbered field of the same kind.
            /// </summary>
            public const string UserRavZusatzkostenX0Kostenart = "USER_Zk{0}Kostenart";
            public const string UserRavZusatzkostenX0Betrag = "USER_Zk{0}Betrag";
            public const string UserRavZusatzkostenX0Prozentsatz = "USER_Zk{0}Prozentsatz";
         }
      }


      /// <summary>
      /// Every key here starts with belnetorZusatzkosten, so the keys stay apart from property
      /// names that lack that prefix.
      /// </summary>
      public struct GarritixProperties
      {
         public const string ZusatzkostenManager = "belnetorZusatzkostenManager";
         public const string ZusatzkostenBelegReferenzenHelper = "belnetorZusatzkostenBelegReferenzenHelper";
         public const string Zusatzkosten = "belnetorZusatzkosten";
         public const string ZusatzkostenReferenzen = "belnetorZusatzkostenReferenzen";
         public const string ZusatzkostenReferenzenLoad = "belnetorZusatzkostenReferenzenLoad";

         public const string ZusatzkostenLoad = "belnetorZusatzkostenLoad";

         public const string ZusatzkostenBuchungsManager = "belnetorZusatzkostenBuchungsManager";
         public const string ZusatzkostenDummyPalettenManager = "belnetorZusatzkostenDummyPalettenManager";

         /// <summary>
         /// The constant name ends in Key, but the stored string ends in Details. Code that reads
         /// the key by its literal must use the Details form.
         /// </summary>
         public const string ZusatzkostenBelegPositionKey = "belnetorZusatzkostenBelegPositionDetails";

         /// <summary>
         /// Both values shorten BelegZuordnung to BelegZu, so they are shorter than their constant
         /// names suggest.
         /// </summary>
         public const string ZusatzkostenBelegPositionErfassungsIdBelegZuordnungCharge = "belnetorZusatzkostenBelegPositionErfassungsIdBelegZuCharge";
         public const string ZusatzkostenBelegPositionErfassungsIdBelegZuordnungPps = "belnetorZusatzkostenBelegPositionErfassungsIdBelegZuPps";
      }

      public struct UmlageverfahrenMengenEinheiten
      {
         public const string Keine = "";
         public const string Diverse = "<diverse>";
         // wegen "Str_KiloGramm" und "Str_VeAnzahl"->"Str_VeLademeter" jetzt in Klartext
         public const string KiloGramm = "kg";
         public const string VeAnzahl = "VE";
         public const string VeLademeter = "LDM";
      }

      /// <summary>
      /// The group holds nine German display labels, one for no allocation and eight for allocation
      /// by a chosen measure. Changing a label changes the visible text wherever the constant is
      /// used.
      /// </summary>
      public struct UmlageverfahrenBezeichnungen
      {
         public const string ZusatzkostenUmlageKeine = "keine Umlage";

         public const string ZusatzkostenUmlageNachWert = "Umlage nach Wert";
         public const string ZusatzkostenUmlageNachGewicht = "Umlage nach Gewicht";
         public const string ZusatzkostenUmlageNachVeAnzahl = "Umlage nach VE-Anzahl";
         public const string ZusatzkostenUmlageNachVeGewicht = "Umlage nach VE-Gewicht";
         public const string ZusatzkostenUmlageNachVeLademeter = "Umlage nach VE-Lademeter";
         public const string ZusatzkostenUmlageNachMenge = "Umlage nach Menge";
         public const string ZusatzkostenUmlageNachMengebasis = "Umlage nach Basismenge";
         public const string ZusatzkostenUmlageNachMengeverkauf = "Umlage nach Verkaufsmenge";
      }

      /// <summary>
      /// These are plain int constants. The numbers do not follow from each other, so each one has
      /// to be kept as it is written here.
      /// </summary>
      public struct GruppenKz
      {
         public const int GruppenTypLaenderKz = 6;
         public const int GruppenTypKunden = 11;
         public const int GruppenTypLieferanten = 12;
         public const int GruppenTypVersandarten = 40008;
         public const int GruppenTypLieferbedingungen = 40011;
      }

      /// <summary>
      /// EK: Einkauf
      /// VK: Verkauf
      /// </summary>
      public struct RahmenvertragTypen
      {
         /// <summary>
         /// Unlike ReferenzTypen, this group adds None as an empty string besides the EK and VK
         /// codes.
         /// </summary>
         public const string None = "";
         public const string Einkauf = "EK";
         public const string Verkauf = "VK";
      }

      /// <summary>
      /// EK: Einkauf
      /// VK: Verkauf
      /// </summary>
      public struct ReferenzTypen
      {
         public const string Einkauf = "EK";
         public const string Verkauf = "VK";
      }

      public struct Security
      {
         /// <summary>
         /// The two short constants pair with the two APP_NAME strings by their name suffixes,
         /// PREISKALKULATION and BELEGZUORDNUNG. Both SUPPORTS flags are constant false, and the
         /// revision is fixed at 5.
         /// </summary>
         public const short SECURITY_APP_ZUSATZKOSTEN_PREISKALKULATION = 10;
         public const short SECURITY_APP_ZUSATZKOSTEN_BELEGZUORDNUNG = 45;

         public const string APP_NAME_ZUSATZKOSTEN_PREISKALKULATION = "Zusatzkosten-Preiskalkulation";
         public const string APP_NAME_ZUSATZKOSTEN_BELEGZUORDNUNG = "Zusatzkosten-Belegzuordnung";

         public const short APP_REVISION = 5;

         public const bool SUPPORTS_CLIENT = false;
         public const bool SUPPORTS_LIGHT = false;
      }
   }

}
