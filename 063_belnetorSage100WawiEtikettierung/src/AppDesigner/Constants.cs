/*
 * Holds the string keys that name the fields of several data structures, grouped into nested
 * structs that serve only as naming scopes, one struct per structure. No member has state or
 * behaviour. Every entry is a public const string, so the compiler copies each value into the code
 * that references it, and callers in other assemblies keep the old text until they are rebuilt.
 * Most values equal their member name, but the BelegerfassungEkVkPps set and several
 * MenuEtikettendruck entries do not, so a text search for a field name has to look at the values.
 * Short names such as Mandant or UserName recur in several structs, and each refers only to the
 * field of its own structure.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.AppDesigner
{
	/// <summary>
	/// Diese Klasse sollte die zur Entwicklungszeit bestehenden Konstanten hosten
	/// um bei geringstmöglichem Änderungsaufwand arbeiten zu können.
	/// </summary>
	public static class Constants
	{
		#region Datenstruktur-Felder
		/// <summary>
		/// DatenstrukturFelder has no instance members and only adds a path level, so callers write
		/// Constants.DatenstrukturFelder.&lt;Structure&gt;.&lt;Field&gt;. Each nested struct below
		/// lists the keys of one structure. The string value, not the member name, is what has to
		/// agree with that structure's field name, character for character.
		/// </summary>
		public struct DatenstrukturFelder
		{
			/// <summary>
			/// Six keys, including a Bag entry that no other struct here has. Unlike most of the
			/// structs below, this one has no UserName key.
			/// </summary>
			public struct ArtikelstammArtikelEAN
			{
				public const string Mandant = "Mandant";
				public const string Nummer = "Nummer";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string EANNummer = "EANNummer";
				public const string Bag = "Bag";
			}
			/// <summary>
			/// These values carry an "belnetorEtikettierung" or "belnetorEtikettendruck" prefix, unlike
			/// the same-named members in BelegerfassungEtikettendruck. The two sets are not
			/// interchangeable, so always pick the struct that matches the structure being read.
			/// </summary>
			public struct BelegerfassungEkVkPps
			{
				/// <summary>
				/// Same constant name as BelegerfassungEtikettendruck.UserName, but a different
				/// string ("belnetorEtikettierungUsername" versus "Username"). Note also the
				/// lowercase "n" here against "UserName" in the positions structure.
				/// </summary>
				public const string UserName = "belnetorEtikettierungUsername";
				/// <summary>
				/// Each of these four values is the text used by BelegerfassungEtikettendruck with
				/// belnetorEtikettierung put in front. For example, DruckjobId becomes
				/// "belnetorEtikettierungDruckjobId" here against "DruckjobId" there.
				/// </summary>
				public const string DruckjobId = "belnetorEtikettierungDruckjobId";
				public const string ConnId = "belnetorEtikettierungConnId";
				public const string Canceled = "belnetorEtikettierungCanceled";
				public const string CanceledMessage = "belnetorEtikettierungCanceledMessage";
				/// <summary>
				/// These two use the belnetorEtikettendruck prefix instead. Their member names also
				/// drop the leading Belegerfassung that the matching members of
				/// BelegerfassungEtikettendruck carry: EtikettendruckPositionen here corresponds to
				/// BelegerfassungEtikettendruckPositionen there.
				/// </summary>
				public const string EtikettendruckPositionen = "belnetorEtikettendruckPositionen";
				public const string EtikettendruckPositionenConfig = "belnetorEtikettendruckPositionenConfig";
			}
			/// <summary>
			/// Unprefixed counterpart of BelegerfassungEkVkPps, with the same seven keys. Each
			/// value is its member name, except UserName, whose value differs in case. Switching a
			/// caller from one struct to the other changes every key it reads.
			/// </summary>
			public struct BelegerfassungEtikettendruck
			{
				public const string UserName = "Username";
				public const string DruckjobId = "DruckjobId";
				public const string ConnId = "ConnId";
				public const string Canceled = "Canceled";
				public const string CanceledMessage = "CanceledMessage";
				public const string BelegerfassungEtikettendruckPositionen = "BelegerfassungEtikettendruckPositionen";
				public const string BelegerfassungEtikettendruckPositionenConfig = "BelegerfassungEtikettendruckPositionenConfig";
			}
			public struct BelegerfassungEtikettendruckPositionen
			{
				public const string UserName = "UserName";
				public const string PosNummer = "PosNummer";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string Matchcode = "Matchcode";
				public const string AuspraegungText = "AuspraegungText";
				public const string Menge = "Menge";
				public const string Mengeneinheit = "Mengeneinheit";
				public const string Mengenart = "Mengenart";
				public const string Faktor = "Faktor";
				public const string Anzahl = "Anzahl";
				public const string Standardanzahl = "Standardanzahl";
				/// <summary>
				/// These three use the short form SerienNr, while MenuEtikettendruckConfig spells
				/// the corresponding keys ChargeSeriennummer, ChargeSeriennummerModus and
				/// ChargeSeriennummerModusText. Code moving values between the two structures has
				/// to map the names and cannot reuse one constant for both.
				/// </summary>
				public const string ChargeSerienNr = "ChargeSerienNr";
				public const string ChargeSerienNrModus = "ChargeSerienNrModus";
				public const string ChargeSerienNrModusText = "ChargeSerienNrModusText";
				public const string Verfallsdatum = "Verfallsdatum";
				public const string DruckjobSubId = "DruckjobSubId";
				public const string Drucker = "Drucker";
				public const string Bericht = "Bericht";
			}
			/// <summary>
			/// Mandant and UserName followed by 13 Bericht/Drucker pairs, one pair per area prefix:
			/// Ek, Vk, Menu, Lager, Fa, FaPos, FaFertigmeldung, Arbeitsgang, Arbeitsplatz,
			/// AdresseBeleg, AdresseStamm, Mitarbeiter and Anlagen. Every area has both keys, named
			/// &lt;Prefix&gt;Bericht and &lt;Prefix&gt;Drucker.
			/// </summary>
			public struct DruckerBerichtZuordnung
			{
				public const string Mandant = "Mandant";
				public const string UserName = "UserName";
				public const string EkBericht = "EkBericht";
				public const string EkDrucker = "EkDrucker";
				public const string VkBericht = "VkBericht";
				public const string VkDrucker = "VkDrucker";
				public const string MenuBericht = "MenuBericht";
				public const string MenuDrucker = "MenuDrucker";
				public const string LagerBericht = "LagerBericht";
				public const string LagerDrucker = "LagerDrucker";
				public const string FaBericht = "FaBericht";
				public const string FaDrucker = "FaDrucker";
				public const string FaPosBericht = "FaPosBericht";
				public const string FaPosDrucker = "FaPosDrucker";
				public const string FaFertigmeldungBericht = "FaFertigmeldungBericht";
				public const string FaFertigmeldungDrucker = "FaFertigmeldungDrucker";
				public const string ArbeitsgangBericht = "ArbeitsgangBericht";
				public const string ArbeitsgangDrucker = "ArbeitsgangDrucker";
				public const string ArbeitsplatzBericht = "ArbeitsplatzBericht";
				public const string ArbeitsplatzDrucker = "ArbeitsplatzDrucker";
				public const string AdresseBelegBericht = "AdresseBelegBericht";
				public const string AdresseBelegDrucker = "AdresseBelegDrucker";
				public const string AdresseStammBericht = "AdresseStammBericht";
				public const string AdresseStammDrucker = "AdresseStammDrucker";
				public const string MitarbeiterBericht = "MitarbeiterBericht";
				public const string MitarbeiterDrucker = "MitarbeiterDrucker";
				public const string AnlagenBericht = "AnlagenBericht";
				public const string AnlagenDrucker = "AnlagenDrucker";
			}
			/// <summary>
			/// Blank lines split the keys into blocks. First comes a general block. Then come
			/// blocks built around keys ending in EK, VK, Lager and PPS. A mixed block follows, and
			/// the last block holds three keys that start with Grundlagen.
			/// </summary>
			public struct Grundlagen
			{
				public const string Mandant = "Mandant";
				public const string MandantBezeichnung = "MandantBezeichnung";
				public const string HinweisText = "HinweisText";
				public const string EANLandeskennzahl = "EANLandeskennzahl";
				public const string ILNBetriebsnummer = "ILNBetriebsnummer";
				public const string KundeVKPreis = "KundeVKPreis";
				public const string ReportPrinterDefinition = "ReportPrinterDefinition";
				public const string EtikettendruckSofort = "EtikettendruckSofort";
				public const string FreieChargeneingabe = "FreieChargeneingabe";

				/// <summary>
				/// EtikettenOhneNachfrage and EtikettenanzahlAenderbar exist for EK, VK, Lager and
				/// PPS. ChargeSerienNrBeruecksichtigen exists only for EK, VK and Lager. The PPS
				/// block has EtikettendruckModusPPS and EtikettendruckFertigmeldungPPS in its
				/// place.
				/// </summary>
				public const string EtikettenOhneNachfrageEK = "EtikettenOhneNachfrageEK";
				public const string EtikettenanzahlAenderbarEK = "EtikettenanzahlAenderbarEK";
				public const string ChargeSerienNrBeruecksichtigenEK = "ChargeSerienNrBeruecksichtigenEK";
				/// <summary>
				/// The RFID reader keys and RS232Port carry no EK suffix even though they sit in
				/// the EK block. In the same way, PreiseAusVKBeleg and HandelsstuecklistenAufloesen
				/// sit unsuffixed in the VK block.
				/// </summary>
				public const string HerstellerRFIDReader = "HerstellerRFIDReader";
				public const string AnschlussRFIDReader = "AnschlussRFIDReader";
				public const string RS232Port = "RS232Port";

				public const string PreiseAusVKBeleg = "PreiseAusVKBeleg";
				public const string EtikettenOhneNachfrageVK = "EtikettenOhneNachfrageVK";
				public const string EtikettenanzahlAenderbarVK = "EtikettenanzahlAenderbarVK";
				public const string ChargeSerienNrBeruecksichtigenVK = "ChargeSerienNrBeruecksichtigenVK";
				public const string HandelsstuecklistenAufloesen = "HandelsstuecklistenAufloesen";

				public const string EtikettenOhneNachfrageLager = "EtikettenOhneNachfrageLager";
				public const string EtikettenanzahlAenderbarLager = "EtikettenanzahlAenderbarLager";
				public const string ChargeSerienNrBeruecksichtigenLager = "ChargeSerienNrBeruecksichtigenLager";

				public const string EtikettenOhneNachfragePPS = "EtikettenOhneNachfragePPS";
				public const string EtikettenanzahlAenderbarPPS = "EtikettenanzahlAenderbarPPS";
				public const string EtikettendruckModusPPS = "EtikettendruckModusPPS";
				public const string EtikettendruckFertigmeldungPPS = "EtikettendruckFertigmeldungPPS";

				public const string EANNummerEntsprichtRVBEAN = "EANNummerEntsprichtRVBEAN";
				public const string EtikettenPalAssi = "EtikettenPalAssi";
				public const string ErwEanNummernSucheArtikelsuche = "ErwEanNummernSucheArtikelsuche";

				/// <summary>
				/// These three names echo the GrundlagenBelegarten and
				/// GrundlagenLagerbewegungsarten structs below, with the EK and VK keys both
				/// echoing the Belegarten name.
				/// </summary>
				public const string GrundlagenBelegartenEK = "GrundlagenBelegartenEK";
				public const string GrundlagenBelegartenVK = "GrundlagenBelegartenVK";
				public const string GrundlagenLagerbewegungsarten = "GrundlagenLagerbewegungsarten";
			}
			/// <summary>
			/// Same layout as GrundlagenLagerbewegungsarten, except that the distinguishing key is
			/// Kennzeichen rather than Bewegungsart. It also has an extra MitPostetikett key.
			/// </summary>
			public struct GrundlagenBelegarten
			{
				public const string Mandant = "Mandant";
				public const string Kennzeichen = "Kennzeichen";
				public const string Bezeichnung = "Bezeichnung";
				public const string MitEtikettierung = "MitEtikettierung";
				public const string MitEtikettierungRFID = "MitEtikettierungRFID";
				public const string MitPostetikett = "MitPostetikett";
			}
			public struct GrundlagenLagerbewegungsarten
			{
				public const string Mandant = "Mandant";
				public const string Bewegungsart = "Bewegungsart";
				public const string Bezeichnung = "Bezeichnung";
				public const string MitEtikettierung = "MitEtikettierung";
				public const string MitEtikettierungRFID = "MitEtikettierungRFID";
			}
			/// <summary>
			/// The largest set. It holds range selections, print options, Bericht and Drucker, job
			/// identifiers, keys for nested collections, quantity keys and finally Config.
			/// </summary>
			public struct MenuEtikettendruck
			{
				public const string Mandant = "Mandant";
				public const string UserName = "UserName";
				public const string Kunde = "Kunde";
				public const string KundeVkPreis = "KundeVkPreis";
				public const string UebernahmeInAdresse = "UebernahmeInAdresse";
				public const string AuspraegungId = "AuspraegungId";
				public const string ArtikelnummerVon = "ArtikelnummerVon";
				public const string ArtikelnummerBis = "ArtikelnummerBis";
				/// <summary>
				/// The Artikelnummer and AuspraegungId ranges each have a Von/Bis pair plus a
				/// matching Show pair. ArtikelgruppeVon and ArtikelgruppeBis have no Show
				/// counterpart, and Artikelgruppen is a separate key beside them.
				/// </summary>
				public const string ArtikelnummerVonShow = "ArtikelnummerVonShow";
				public const string ArtikelnummerBisShow = "ArtikelnummerBisShow";
				public const string AuspraegungIdVon = "AuspraegungIdVon";
				public const string AuspraegungIdBis = "AuspraegungIdBis";
				public const string AuspraegungIdVonShow = "AuspraegungIdVonShow";
				public const string AuspraegungIdBisShow = "AuspraegungIdBisShow";
				public const string ArtikelgruppeVon = "ArtikelgruppeVon";
				public const string ArtikelgruppeBis = "ArtikelgruppeBis";
				public const string Artikelgruppen = "Artikelgruppen";
				public const string ProduktionVariante = "ProduktionVariante";
				public const string NurGrundartikel = "NurGrundartikel";
				public const string NurStandardEAN = "NurStandardEAN";
				public const string ChargeSerienNrDrucken = "ChargeSerienNrDrucken";
				public const string FreieChargeSerienNrEingabe = "FreieChargeSerienNrEingabe";
				public const string Sortierung = "Sortierung";
				public const string DruckSofort = "DruckSofort";
				public const string Vorschau = "Vorschau";
				public const string Anzahl = "Anzahl";
				public const string Bericht = "Bericht";
				public const string Drucker = "Drucker";
				public const string UebernahmeReportPrinterDef = "UebernahmeReportPrinterDef";
				public const string DruckjobId = "DruckjobId";
				public const string ConnId = "ConnId";
				/// <summary>
				/// From here on the value differs from the member name. ArtikelSeriennummernItems
				/// maps to "EtikettendruckSeriennummern" and ArtikelChargenItems to
				/// "EtikettendruckChargen", and the two FreeInput members append FreeInput to those
				/// values. The member names themselves never appear as keys.
				/// </summary>
				public const string ArtikelSeriennummernItems = "EtikettendruckSeriennummern";
				public const string ArtikelChargenItems = "EtikettendruckChargen";
				public const string ArtikelSeriennummernItemsFreeInput = "EtikettendruckSeriennummernFreeInput";
				public const string ArtikelChargenItemsFreeInput = "EtikettendruckChargenFreeInput";
				public const string ArtikelVariantenItems = "EtikettendruckVarianten";

				public const string MengeGesamt = "MengeGesamt";
				public const string MengeAuswahl = "MengeAuswahl";
				public const string MengeDifferenz = "MengeDifferenz";
				public const string MengeAufEtikett = "MengeAufEtikett";
				public const string ReferenznummerAufEtikett = "ReferenznummerAufEtikett";
				public const string ReferenzzeichenAufEtikett = "ReferenzzeichenAufEtikett";

				/// <summary>
				/// The value is "EtikettendruckConfig", not "Config". It shares the Etikettendruck
				/// prefix of the collection keys above.
				/// </summary>
				public const string Config = "EtikettendruckConfig";
			}
			/// <summary>
			/// Keys for one row of the Charge and Seriennummer list. Charge and Seriennummer are
			/// separate keys next to ChargeSerienNrModus, with Bestand, Menge, Verfallsdatum and
			/// Ausgewaehlt alongside.
			/// </summary>
			public struct MenuEtikettendruckChargenSerienNr
			{
				public const string Mandant = "Mandant";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string ChargeSerienNrModus = "ChargeSerienNrModus";
				public const string Charge = "Charge";
				public const string Bestand = "Bestand";
				public const string Menge = "Menge";
				public const string Verfallsdatum = "Verfallsdatum";
				public const string Seriennummer = "Seriennummer";
				public const string Ausgewaehlt = "Ausgewaehlt";
			}
			/// <summary>
			/// Compared with BelegerfassungEtikettendruckPositionen, this set adds Id, Kto and
			/// KtoMatchcode. It has no Menge, PosNummer or UserName key, and it spells the Charge
			/// keys in full.
			/// </summary>
			public struct MenuEtikettendruckConfig
			{
				public const string Mandant = "Mandant";
				public const string ConnId = "ConnId";
				public const string DruckjobId = "DruckjobId";
				public const string DruckjobSubId = "DruckjobSubId";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string Matchcode = "Matchcode";
				public const string AuspraegungText = "AuspraegungText";
				public const string Kto = "Kto";
				public const string KtoMatchcode = "KtoMatchcode";
				public const string Faktor = "Faktor";
				public const string Anzahl = "Anzahl";
				public const string Standardanzahl = "Standardanzahl";
				public const string Bericht = "Bericht";
				public const string Drucker = "Drucker";
				public const string Id = "Id";
				public const string ChargeSeriennummer = "ChargeSeriennummer";
				public const string ChargeSeriennummerModus = "ChargeSeriennummerModus";
				public const string ChargeSeriennummerModusText = "ChargeSeriennummerModusText";
				public const string Verfallsdatum = "Verfallsdatum";
			}
			/// <summary>
			/// Numbered pairs Bezeichnung1/2, Auspraegung1Text/2Text and Sortierung1/2 sit beside a
			/// combined AuspraegungText. Menge is the only quantity key.
			/// </summary>
			public struct MenuEtikettendruckVarianten
			{
				public const string Mandant = "Mandant";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string Matchcode = "Matchcode";
				public const string Bezeichnung1 = "Bezeichnung1";
				public const string Bezeichnung2 = "Bezeichnung2";
				public const string AuspraegungText = "AuspraegungText";
				public const string Auspraegung1Text = "Auspraegung1Text";
				public const string Auspraegung2Text = "Auspraegung2Text";
				public const string Sortierung1 = "Sortierung1";
				public const string Sortierung2 = "Sortierung2";
				public const string Menge = "Menge";
			}
		}
		#endregion
	}
}
