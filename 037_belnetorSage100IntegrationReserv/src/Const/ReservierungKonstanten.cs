/*
 * Names and ids shared by the reservation code: user field names on items, batches, document
 * types, customers, production orders and warehouses, permission and option keys, property-bag
 * keys, a stock movement code, numeric company property ids and interval codes. The nested structs
 * only group constants and hold no state. ZukunftigerLagerBestandData reads two of the company
 * property ids through the company's PropertyManager.
 */
using System;

namespace belnetor.Sage100.Integration.Reservierung.Const
{
	public static class ReservierungKonstanten
	{
		public struct BenutzerfeldKlassen
		{
			public const String AbaReservierung = "abaReservierung";
		}

		public struct BenutzerfeldTabellen
		{
			public const String AbaReservierungen = "abaReservierungen";
		}

		public struct Benutzerfelder
		{
			public struct Artikel
			{
				public const String
					UserMitReservierungVk = "USER_MitReservierungVK";
			}

			public struct Charge
			{
				public const String
					UserFaBelId = "USER_FaBelID",
					UserIstFreigegeben = "USER_IstFreigegeben",
					UserAuslieferterminHersteller = "USER_AuslieferterminHersteller",
					UserAuslieferterminZentrallager = "USER_AuslieferterminZentrallager",
					UserAuslieferterminVerkaufsstelle = "USER_AuslieferterminVerkaufsstelle";
			}

			/// <summary>
			/// The field names differ in word order: UserReservierungErfassungModus holds the text
			/// USER_ReservierungModusErfassung.
			/// </summary>
			public struct EkVkBelegarten
			{
				public const String
					UserReservierungWirkung = "USER_ReservierungWirkung",
					UserReservierungErfassungModus = "USER_ReservierungModusErfassung";
			}

			public struct Fertigungsauftrag
			{
				public const String
					UserChargePalVorlage = "USER_ChargePalVorlage";
			}

			public struct Kontokorrent
			{
				public const String
					UserMitReservierung = "USER_MitReservierung";
			}

			public struct Lager
			{
				public const String
					UserReservierungVerkauf = "USER_ReservierungVerkauf";

				public const String
					UserReservierungPps = "USER_ReservierungPps";
			}

			public struct VkBelegarten
			{
				public const String
					UserReservierungModus = "USER_ReservierungModus";
			}
		}

		public struct Berechtigungen
		{
			public struct Rechte
			{
				/// <summary>
				/// The values keep their umlauts, so a transliterated spelling would be a different
				/// string.
				/// </summary>
				public const String
					Lesen = "Lesen",
					Aendern = "Ändern",
					Einfuegen = "Einfügen",
					Loeschen = "Löschen";
			}

			/// <summary>
			/// The option key is the permission key ReservierungFunktionen extended by
			/// ".Reservierung".
			/// </summary>
			public struct ReservierungenOptions
			{
				public const String
				ReservierungFunktionenReservierung = "abaReservierungen.Funktionen.Reservierung";
			}

			public struct ReservierungenPermissions
			{
				public const String
					ReservierungFunktionen = "abaReservierungen.Funktionen";
			}
		}

		public struct GarritixPropertyKeys
		{
			/// <summary>
			/// All keys share the prefix belnetorReservierungen, so a new key must differ in its
			/// suffix.
			/// </summary>
			public const String
				ReservierungenKey = "belnetorReservierungen",
				ReservierungenKeyLoaded = "belnetorReservierungenLoaded",
				ReservierungenInfoListKey = "belnetorReservierungenInfoList",
				ReservierungenErfassungsKey = "belnetorReservierungenErfassungsKey",
				ReservierungenErfassungsParameterKey = "belnetorReservierungenErfassungsParameter";
		}

		public struct Lagerbewegungsarten
		{
			public const String
				EM = "EM";
		}

		public struct MandantenEigenschaften
		{
			/// <summary>
			/// These are numeric company property ids, so changing a value reads a different
			/// property. ZukunftigerLagerBestandData converts AnzeigeZukuenftigerZugaenge with
			/// ToBoolean to switch expected receipts on. It converts AnzahlKarenztage with ToInt32
			/// and uses it as the grace-day count.
			/// </summary>
			public const int
				AnzahlKarenztage = 250204102,
				ZeitlicheBefristeteReservierungZeit = 250209318,
				ZeitlicheBefristeteReservierungZeitraum = 250209319,
				BeruecksichtigungGesperrteLagerVk = 250209320,
				BeruecksichtigungGesperrteLagerPps = 250209321,
				ModusFarblicheDarstellungDatum = 250209328,
				DarstellungZeitraum = 250209303,
				DarstellungZeitraumIntervallEins = 250209304,
				DarstellungZeitraumIntervallZwei = 250209305,
				DarstellungZeitraumIntervallDrei = 250209306,
				DarstellungZeitraumFarbeEins = 250209311,
				DarstellungZeitraumFarbeZwei = 250209312,
				DarstellungZeitraumFarbeDrei = 250209313,
				DarstellungFarbeZukuenftigerZugangChargen = 250209314,
				UebernahmeChargenInZielbelegVk = 250209322,
				AutoReservierungBeiEinlastenProdAuftrag = 250209327,
				FreigabeStatusVk = 250209301,
				FreigabeStatusPps = 250209307,
				AnzeigeZukuenftigerZugaenge = 250209329,
				Aenderungsprotokoll = 250209330,
				DauerTemporaereReservierungVerkauf = 250209337,
				LoeschenReservierungVorgBeenden = 250209315,
				LoeschenReservierungFaBeenden = 250209316,
				MdeFreigabeCheckFreigabeStatusCharge = 250209331,
				MdeFreigabeCheckLagerbestandCharge = 250209332,
				MdeFreigabeCheckMengeReserviertCharge = 250209333,
				ChargeInDimTextVkBelegart = 250209334,
				ChargeInDimTextVkZusatztext = 250209335,
				ChargeInDimTextVkAnzeigeAufbau = 250209336,
				ChargeInDimensionstextPps = 250209338,
                DatenherkunftBestand = 250209339,
			    MdeFreigabeMengenChargeNurReserviert = 250209340;
		}

		public struct ZeitIntervalle
		{
			/// <summary>
			/// Two codes, ww and wk, both stand for weeks.
			/// </summary>
			public const String
				Tage = "d",
				Wochen = "ww",
				Wochen2 = "wk",
				Monate = "m";
		}
	}
}
