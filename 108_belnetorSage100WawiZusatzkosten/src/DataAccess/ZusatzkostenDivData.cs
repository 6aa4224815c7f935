/*
 * Reads additional-cost settings and master data for one Mandant from the database, running every
 * query through man.MainDevice. The scalar lookups read a Belegart setting, an article weight or
 * flag, or Kreditor data. The reader methods match a Beleg against configured Bereiche,
 * Kostenarten, Kreditor zones and zone price lists, where '*' in a rule column matches any value.
 * Four methods only hand off to other *Data classes, passing man.Id next to man. The class holds
 * no state, so the methods can be called in any order.
 */
using System;
using System.Collections.Generic;
using System.Data;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.abaTools;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	/// <summary>
	/// Static and stateless: every method takes the Mandant whose MainDevice runs the query.
	/// </summary>
	public static class ZusatzkostenDivData
	{
		#region GetBelegartZusatzkostenModus

		/// <summary>
		/// Returns USER_ZusatzkostenModus of the Belegart with this Kennzeichen. The short is cast
		/// to the enum without any check, so a stored number with no matching enum member comes
		/// back as an undefined enum value and raises no error.
		/// </summary>
		public static ZkEnum.ZusatzkostenBelegartModus GetBelegartZusatzkostenModus(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
		{
			// Tabelle für Belegart nach Belegart unterscheiden
			string belegartTable = "KHKVKBelegarten";
			// Only Bestellung switches to the EK table; every other Erfassungsart reads the VK
			// table. The interpolated table name is always one of these two literals, while the
			// Kennzeichen goes in as a parameter.
			if (erfassungsart == Erfassungsart.Bestellung)
				belegartTable = "KHKEKBelegarten";

			// SQL Command
			var cmdText = $@"SELECT USER_ZusatzkostenModus FROM {belegartTable} WHERE Kennzeichen = @Kennzeichen";

			var prms = new { Kennzeichen = kennzeichen };

			short retval = man.MainDevice.ExecuteScalar<short>(cmdText, prms);

			// Return value
			return (ZkEnum.ZusatzkostenBelegartModus)retval;
		}

		#endregion

		#region GetBelegartZusatzkostenWirkung

		/// <summary>
		/// Same lookup as GetBelegartZusatzkostenModus, but it reads USER_ZusatzkostenWirkung; the
		/// short is again cast to the enum unchecked.
		/// </summary>
		public static ZkEnum.ZusatzkostenBelegartWirkung GetBelegartZusatzkostenWirkung(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
		{
			// Tabelle für Belegart nach Belegart unterscheiden
			string belegartTable = "KHKVKBelegarten";
			if (erfassungsart == Erfassungsart.Bestellung)
				belegartTable = "KHKEKBelegarten";

			// SQL Command
			var cmdText = $@"SELECT ba.USER_ZusatzkostenWirkung FROM {belegartTable} ba WHERE ba.Kennzeichen = @Kennzeichen";

			var prms = new { Kennzeichen = kennzeichen };

			short retval = man.MainDevice.ExecuteScalar<short>(cmdText, prms);

			// Return value
			return (ZkEnum.ZusatzkostenBelegartWirkung)retval;
		}

		#endregion

		#region GetBelegartZusatzkostenWirkung (byBelId)

		/// <summary>
		/// Overload that starts from a Beleg rather than a Kennzeichen: it joins the Beleg's
		/// Belegkennzeichen to the Belegart and returns that Belegart's Wirkung. The Mandant filter
		/// applies to the Beleg table only, so the Belegart side is matched by Kennzeichen alone.
		/// </summary>
		public static ZkEnum.ZusatzkostenBelegartWirkung GetBelegartZusatzkostenWirkung(Mandant man, int belId, Erfassungsart erfassungsart)
		{
			// Tabelle für Belegart nach Belegart unterscheiden
			string belegartTable = ((erfassungsart == Erfassungsart.Bestellung) ? "KHKEKBelegarten" : "KHKVKBelegarten");
			// Both names depend on the same Erfassungsart test, so Belege and Belegarten always
			// come from one side: EK for Bestellung and VK otherwise.
			string belegTable = ((erfassungsart == Erfassungsart.Bestellung) ? "KHKEKBelege" : "KHKVKBelege");

			// SQL Command
			var cmdText = $@"SELECT ba.USER_ZusatzkostenWirkung FROM {belegartTable} ba inner join {belegTable} b on b.Belegkennzeichen = ba.Kennzeichen WHERE b.Mandant = @Mandant and b.BelId = @belId";

			var prms = new { Mandant = man.Id, belId = belId };

			short retval = man.MainDevice.ExecuteScalar<short>(cmdText, prms);

			// Return value
			return (ZkEnum.ZusatzkostenBelegartWirkung)retval;
		}

		#endregion

		#region GetBelegartZusatzkostenRueckstellungenModus (Obsolete)

		/// <summary>
		/// Reads USER_ZusatzkostenRueckstellungenModus with the same table choice as the other
		/// Belegart lookups. The Obsolete attribute makes the compiler warn at every call site.
		/// </summary>
		[Obsolete]
		public static ZkEnum.ZusatzkostenBelegartRueckstellungenModus GetBelegartZusatzkostenRueckstellungenModus(Mandant man, string kennzeichen, Erfassungsart erfassungsart)
		{
			// Tabelle für Belegart nach Belegart unterscheiden
			string belegartTable = "KHKVKBelegarten";
			if (erfassungsart == Erfassungsart.Bestellung)
				belegartTable = "KHKEKBelegarten";

			// SQL Command
			var cmdText = $@"SELECT USER_ZusatzkostenRueckstellungenModus FROM {belegartTable} WHERE Kennzeichen = @Kennzeichen";

			var prms = new { Kennzeichen = kennzeichen };

			short retval = man.MainDevice.ExecuteScalar<short>(cmdText, prms);

			// Return value
			return (ZkEnum.ZusatzkostenBelegartRueckstellungenModus)retval;
		}

		#endregion

		#region ArtikelGewichtLME

		/// <summary>
		/// Returns GewichtLME of one variant row, which is keyed by Mandant, Artikelnummer and
		/// AuspraegungID together.
		/// </summary>
		public static decimal ArtikelGewichtLME(Mandant man, string artikelnummer, int auspraegungId)
		{
			// SQL Command
			var cmdText = $@"SELECT GewichtLME FROM ELBELORArtikelVarianten WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

			var prms = new { Mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId };

			decimal retval = man.MainDevice.ExecuteScalar<decimal>(cmdText, prms);

			// Return value
			return retval;
		}

		#endregion

		#region ArtikelGewicht

		/// <summary>
		/// Same lookup as ArtikelGewichtLME, but it reads the Gewicht column.
		/// </summary>
		public static decimal ArtikelGewicht(Mandant man, string artikelnummer, int auspraegungId)
		{
			// SQL Command
			var cmdText = $@"SELECT Gewicht FROM ELBELORArtikelVarianten WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";

			var prms = new { Mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId };

			decimal retval = man.MainDevice.ExecuteScalar<decimal>(cmdText, prms);

			// Return value
			return retval;
		}

		#endregion

		#region IstPalettenArtikel

		/// <summary>
		/// Reads the flag from the article table rather than the variant table, so unlike the
		/// weight lookups it takes no AuspraegungID.
		/// </summary>
		public static bool IstPalettenArtikel(Mandant man, string artikelnummer)
		{
			// SQL Command
			var cmdText = $@"SELECT USER_IstPalettenArtikel FROM ELBELORArtikel WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer";

			var prms = new { Mandant = man.Id, Artikelnummer = artikelnummer };

			bool retval = man.MainDevice.ExecuteScalar<bool>(cmdText, prms);

			// Return value
			return retval;
		}

		#endregion

		#region KreditorExists

		/// <summary>
		/// Tests for presence only; the selected Kto value is never read. Because of KtoArt = 'K',
		/// an account number that exists only under another KtoArt yields false.
		/// </summary>
		public static bool KreditorExists(Mandant man, string kreditor)
		{
			// SQL Command
			var cmdText = $@"SELECT Kto FROM ELBELORKontokorrent WHERE Mandant = @Mandant AND Kto = @Kto AND KtoArt = 'K'";

			var prms = new { Mandant = man.Id, Kto = kreditor };

			return man.MainDevice.Exists(cmdText, prms);
		}

		#endregion

		#region KreditorMatchcode

		/// <summary>
		/// Uses the same filter as KreditorExists, so it finds a Matchcode only for accounts that
		/// pass that test.
		/// </summary>
		public static string KreditorMatchcode(Mandant man, string kreditor)
		{
			// SQL Command
			var cmdText = $@"SELECT Matchcode FROM ELBELORKontokorrent WHERE Mandant = @Mandant AND Kto = @Kto AND KtoArt = 'K'";

			var prms = new { Mandant = man.Id, Kto = kreditor };

			return man.MainDevice.ExecuteScalar<string>(cmdText, prms);
		}

		#endregion

		#region LookupVersandartVersender

		/// <summary>
		/// The GruppenTyp condition limits abaVersandarten to the Versandarten group, so the same
		/// Versandart key under another group type does not match.
		/// </summary>
		public static string LookupVersandartVersender(Mandant man, string versandart)
		{
			// SQL Command
			var cmdText = $@"SELECT Versender FROM abaVersandarten WHERE Mandant = @Mandant AND Versandart = @Versandart AND GruppenTyp = @GruppenTypVersandarten";

			var prms = new { Mandant = man.Id, Versandart = versandart, GruppenTypVersandarten = (int)abaGruppenEnum.Versandarten };

			return man.MainDevice.ExecuteScalar<string>(cmdText, prms);
		}

		#endregion


		#region BelegZusatzkostenBereicheReader

		/// <summary>
		/// Returns an open reader over the active Bereiche whose Belegart, Lieferbedingung and
		/// Versandart rule rows all match the Beleg; the caller has to read and dispose it. The
		/// three rule tables are joined independently, so a Bereich with two matching Belegart rows
		/// (for example the exact Kennzeichen and '*') comes back twice. A Bereich that has no row
		/// in one of the rule tables is dropped by the inner joins.
		/// </summary>
		public static IDataReader BelegZusatzkostenBereicheReader(Mandant man, Beleg beleg)
		{
			// SQL Command
			var cmdText = $@"SELECT zkBereiche.Mandant "
				+ @" , zkBereiche.ID AS ZkBereichID "
				+ @" , zkBereiche.Aktiv AS ZkBereichAktiv "
				+ @" , zkBereiche.Bereich AS ZkBereich "
				+ @" , zkBereiche.Bezeichnung AS ZkBereichBezeichnung "
				+ @" , zkBereicheBelArt.Belegkennzeichen AS ZkBelegkennzeichen "
				+ @" , zkBereicheLiefBed.Lieferbedingung AS ZkLieferbedingung "
				+ @" , zkBereicheVersArt.Versandart AS ZkVersandart";
			// This subquery depends only on the Beleg's Versandart, so every row carries the same
			// VersandartenVersender. TOP (1) keeps it to a single value when several rows match.
			cmdText += @" , (SELECT TOP (1) Versender FROM abaVersandarten " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" WHERE Mandant = @Mandant AND Versandart = @Versandart AND GruppenTyp = @GruppenTypVersandarten " + @" ) AS VersandartenVersender";
			cmdText += @" FROM abaZusatzkostenBereiche zkBereiche " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" INNER JOIN abaZusatzkostenBereicheBelegarten zkBereicheBelArt " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" " + @" ON zkBereicheBelArt.ZusatzkostenBereichID = zkBereiche.ID INNER JOIN abaZusatzkostenBereicheLieferbedingungen zkBereicheLiefBed " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" " + @" ON zkBereicheLiefBed.ZusatzkostenBereichID = zkBereiche.ID INNER JOIN abaZusatzkostenBereicheVersandarten zkBereicheVersArt " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" " + @" ON zkBereicheVersArt.ZusatzkostenBereichID = zkBereiche.ID";
			// Aktiv must equal -1 exactly, so any other value counts as inactive. Each OR lets a
			// '*' rule row match a Beleg of any value.
			cmdText += @" WHERE zkBereiche.Mandant = @Mandant"
				+ @" AND zkBereiche.Aktiv = -1"
				+ @" AND ((zkBereicheBelArt.Belegkennzeichen = @Belegkennzeichen) OR (zkBereicheBelArt.Belegkennzeichen = '*'))"
				+ @" AND ((zkBereicheLiefBed.Lieferbedingung = @Lieferbedingung) OR (zkBereicheLiefBed.Lieferbedingung = '*'))"
				+ @" AND ((zkBereicheVersArt.Versandart = @Versandart) OR (zkBereicheVersArt.Versandart = '*'))"
				;
			cmdText += @" ORDER BY zkBereiche.Bereich";

			// Parameter
			var prms = new
			{
				Mandant = man.Id,
				Belegkennzeichen = beleg.Kennzeichen,
				Lieferbedingung = beleg.Lieferbedingung,
				Versandart = beleg.Versand,
				GruppenTypVersandarten = (int)abaGruppenEnum.Versandarten
			};

			// DataReader
			IDataReader dr = man.MainDevice.ExecuteReader(cmdText, prms);

			// Return DataReader
			return dr;
		}

		#endregion

		#region BelegZusatzkostenKostenartenReader

		/// <summary>
		/// Returns one row per active Kostenart that belongs to at least one active Bereich
		/// matching the Beleg. It uses the same '*'-aware rule joins as
		/// BelegZusatzkostenBereicheReader. The reader is returned open for the caller to consume
		/// and dispose.
		/// </summary>
		public static IDataReader BelegZusatzkostenBereicheKostenartenReader(Mandant man, Beleg beleg)
		{
			// SQL Command
			var cmdText = $@"SELECT zkArten.Mandant "
				+ @" , zkArten.Kostenart AS Kostenart "
				+ @" , MIN(zkArten.Bezeichnung) AS Bezeichnung"
				+ @"   , STUFF( ("
				+ @"             SELECT ', ' + CAST(zkBereiche2.ID AS varchar(50)) "
				+ @"               FROM abaZusatzkostenArten zkArten2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"              INNER JOIN abaZusatzkostenBereiche zkBereiche2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"                 ON zkBereiche2.ID = zkArten2.ZusatzkostenBereichID"
				+ @"              WHERE zkArten2.Mandant = zkArten.Mandant"
				+ @"                AND zkArten2.Kostenart = zkArten.Kostenart "
				+ @"              FOR XML PATH ('')"
				+ @"           ) , 1, 1, '') "
				+ @"  AS ListBereicheID"
				;
			// Duplicate rows coming from the rule-table joins do no harm here, because the GROUP
			// BY below folds them together.
			cmdText += @" FROM abaZusatzkostenArten zkArten "
				+ WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"INNER JOIN abaZusatzkostenBereiche zkBereiche "
				+ WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"  ON zkBereiche.ID = zkArten.ZusatzkostenBereichID "
				+ @"INNER JOIN abaZusatzkostenBereicheBelegarten zkBereicheBelArt "
				+ WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"  ON zkBereicheBelArt.ZusatzkostenBereichID = zkBereiche.ID "
				+ @"INNER JOIN abaZusatzkostenBereicheLieferbedingungen zkBereicheLiefBed "
				+ WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"  ON zkBereicheLiefBed.ZusatzkostenBereichID = zkBereiche.ID "
				+ @"INNER JOIN abaZusatzkostenBereicheVersandarten zkBereicheVersArt "
				+ WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @"  ON zkBereicheVersArt.ZusatzkostenBereichID = zkBereiche.ID";
			cmdText += @" WHERE zkArten.Mandant = @Mandant"
				+ @" AND zkArten.Aktiv = -1"
				+ @" AND zkBereiche.Aktiv = -1 "
				+ @" AND ((zkBereicheBelArt.Belegkennzeichen = @Belegkennzeichen) OR (zkBereicheBelArt.Belegkennzeichen = '*'))"
				+ @" AND ((zkBereicheLiefBed.Lieferbedingung = @Lieferbedingung) OR (zkBereicheLiefBed.Lieferbedingung = '*'))"
				+ @" AND ((zkBereicheVersArt.Versandart = @Versandart) OR (zkBereicheVersArt.Versandart = '*'))"
				;
			// Grouping by Mandant and Kostenart collapses the join rows, and MIN picks one
			// Bezeichnung when Bereiche describe the same Kostenart differently. ListBereicheID
			// comes from a correlated subquery that applies neither the Aktiv nor the Beleg
			// filters, so it lists every Bereich carrying that Kostenart. For IDs 3 and 7, FOR XML
			// PATH yields ', 3, 7'; STUFF removes only the first character, leaving ' 3, 7' with a
			// leading space.
			cmdText += @" GROUP BY zkArten.Mandant, zkArten.Kostenart ORDER BY zkArten.Mandant, zkArten.Kostenart";

			// Parameter
			var prms = new
			{
				Mandant = man.Id,
				Belegkennzeichen = beleg.Kennzeichen,
				Lieferbedingung = beleg.Lieferbedingung,
				Versandart = beleg.Versand
			};

			// DataReader
			IDataReader dr = man.MainDevice.ExecuteReader(cmdText, prms);

			// Return DataReader
			return dr;
		}

		#endregion

		#region GetBelegZusatzkostenKontoItems

		/// <summary>
		/// Hands the Beleg's Kontogruppe and A0Konto to ZusatzkostenKontoItemData.
		/// </summary>
		public static IList<ZusatzkostenKontoItem> GetBelegZusatzkostenKontoItems(Mandant man, Beleg beleg)
		{
			return ZusatzkostenKontoItemData.GetZusatzkostenKontoList(man, man.Id, beleg.Kontogruppe, beleg.A0Konto);
		}

		#endregion


		#region GetZusatzkostenKreditorZonenItems

		/// <summary>
		/// Hands off to ZusatzkostenKreditorZonenItemData, passing nurZonenMitPreislisten through
		/// unchanged.
		/// </summary>
		public static IList<ZusatzkostenKreditorZonenItem> GetKreditorZonenItems(Mandant man, string kreditor, bool nurZonenMitPreislisten)
		{
			return ZusatzkostenKreditorZonenItemData.GetKreditorZonenList(man, man.Id, kreditor, nurZonenMitPreislisten);
		}

		#endregion


		#region BelegZusatzkostenZonenReader

		/// <summary>
		/// Returns an open reader of the zone and PLZ rows that apply to the Beleg's Land and
		/// Postleitzahl, for the given Kreditor or for '*' zones.
		/// </summary>
		public static IDataReader BelegZusatzkostenZonenReader(Mandant man, Beleg beleg, string kreditor)
		{
			// Parameter ermitteln (nur die erste vorhandene Lieferadresse wird herangezogen)
			string land = beleg.A1Land, plz = beleg.A1Postleitzahl;
			// A0 replaces A1 only when both A1Land and A1Postleitzahl are blank. If just one of
			// them is filled, both values stay A1 and the blank one goes into the query as it is.
			if (String.IsNullOrWhiteSpace(beleg.A1Land) && String.IsNullOrWhiteSpace(beleg.A1Postleitzahl))
			{ land = beleg.A0Land; plz = beleg.A0Postleitzahl; }

			// SQL Command
			var cmdText = $@"SELECT zkKreditorZonen.Mandant "
				+ @" , zkKreditorZonen.ID AS ZonenID"
				+ @" , zkKreditorZonen.Kreditor AS ZonenKreditor "
				+ @" , zkKreditorZonen.Zone AS Zone"
				+ @" , zkKreditorZonen.Bezeichnung AS ZonenBezeichnung"
				+ @" , zkKreditorZonen.Gruppe As ZonenGruppe"
				+ @" , zkKreditorZonenPlz.ID AS ZonenPlzID"
				+ @" , zkKreditorZonenPlz.Land AS Land"
				+ @" , zkKreditorZonenPlz.PlzVon AS PlzVon"
				+ @" FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" INNER JOIN abaZusatzkostenKreditorZonen zkKreditorZonen " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" ON zkKreditorZonen.ID = zkKreditorZonenPlz.ZonenID"
				;
			// PlzVon acts as a lower bound with '*' stripped and is compared as text. For
			// Postleitzahl '50667', '4*' becomes '4' and passes, '6*' becomes '6' and fails, and a
			// bare '*' passes by the second test.
			cmdText += @" WHERE zkKreditorZonen.Mandant = @Mandant"
				+ @" AND ((zkKreditorZonen.Kreditor = @Kreditor) OR (zkKreditorZonen.Kreditor = '*'))"
				+ @" AND ((zkKreditorZonenPlz.Land = @Land) OR (zkKreditorZonenPlz.Land = '*'))"
				+ @" AND ((REPLACE(zkKreditorZonenPlz.PlzVon, '*', '') <= @Postleitzahl) OR (zkKreditorZonenPlz.PlzVon = '*'))";
			// Keeps only rows whose stripped PlzVon equals the largest qualifying PlzVon among the
			// zones of the same Gruppe with the same Land value, so the most specific bound wins.
			// With '4*', '5*' and '*' in one group, MAX of '4', '5' and '' is '5', and only the
			// '5*' row remains.
			cmdText += @" AND (REPLACE(zkKreditorZonenPlz.PlzVon, '*', '') = "
				+ @" (SELECT MAX(REPLACE(zkKreditorZonenPlz2.PlzVon, '*', '')) "
				+ @" FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" WHERE zkKreditorZonenPlz2.Mandant = zkKreditorZonenPlz.Mandant"
				+ @" AND zkKreditorZonenPlz2.ZonenID"
				+ @" IN (SELECT ID FROM abaZusatzkostenKreditorZonen zkKreditorZonen2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" WHERE zkKreditorZonen2.Mandant = zkKreditorZonen.Mandant AND zkKreditorZonen2.Gruppe = zkKreditorZonen.Gruppe)"
				+ @" AND zkKreditorZonenPlz2.Land = zkKreditorZonenPlz.Land"
				+ @" AND ((REPLACE(zkKreditorZonenPlz2.PlzVon, '*', '') <= @Postleitzahl) OR (zkKreditorZonenPlz2.PlzVon = '*'))"
				+ @" ) )"
				;
			// Rows of one zone arrive together, ordered by Land and then PlzVon.
			cmdText += @" ORDER BY zkKreditorZonen.Zone, zkKreditorZonenPlz.Land, zkKreditorZonenPlz.PlzVon";

			// Parameter
			var prms = new
			{
				Mandant = man.Id,
				Kreditor = kreditor,
				Land = land,
				Postleitzahl = plz
			};

			// DataReader
			IDataReader dr = man.MainDevice.ExecuteReader(cmdText, prms);

			// Return DataReader
			return dr;
		}

		#endregion

		#region BelegZusatzkostenZonenPreislistenReader

		/// <summary>
		/// Returns the price lists of the zones that match the Beleg's address, filtered by the
		/// Beleg's Liefertermin. The zone and PLZ filtering mirrors BelegZusatzkostenZonenReader.
		/// </summary>
		internal static IDataReader BelegZusatzkostenZonenPreislistenReader(Mandant man, Beleg beleg, string kreditor)
		{
			// Parameter ermitteln (nur die erste vorhandene Lieferadresse wird herangezogen)
			string land = beleg.A1Land, plz = beleg.A1Postleitzahl;
			if (String.IsNullOrWhiteSpace(beleg.A1Land) && String.IsNullOrWhiteSpace(beleg.A1Postleitzahl))
			{ land = beleg.A0Land; plz = beleg.A0Postleitzahl; }

			// SQL Command
			var cmdText = $@"SELECT zkKreditorZonenPreislisten.Mandant "
				+ @" , zkKreditorZonenPreislisten.ID AS ID"
				+ @" , zkKreditorZonenPreislisten.Bezeichnung AS Bezeichnung"
				+ @" , zkKreditorZonenPreislisten.Gruppe AS Gruppe"
				+ @" , zkKreditorZonen.ID AS ZonenID"
				+ @" , zkKreditorZonen.Kreditor AS ZonenKreditor "
				+ @" , zkKreditorZonen.Zone AS Zone"
				+ @" , zkKreditorZonen.Bezeichnung AS ZonenBezeichnung"
				+ @" , zkKreditorZonen.Gruppe As ZonenGruppe"
				+ @" , zkKreditorZonenPlz.ID AS ZonenPlzID"
				;
			// A price list reaches the PLZ rows through its zone, so it yields one row per PLZ row
			// of that zone until the PLZ filters narrow them.
			cmdText += @" FROM abaZusatzkostenKreditorZonenPreislisten zkKreditorZonenPreislisten " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" INNER JOIN abaZusatzkostenKreditorZonen zkKreditorZonen " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" ON zkKreditorZonen.ID = zkKreditorZonenPreislisten.ZonenID"
				+ @" INNER JOIN abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" ON zkKreditorZonenPlz.ZonenID = zkKreditorZonen.ID";
			// A price list counts only if it is valid on the delivery date or has no GueltigVon.
			// Per zone and group, only the list with the latest GueltigVon up to that date is
			// kept. A list with a NULL GueltigVon only passes while no dated list up to that date
			// exists for that zone and group.
			cmdText += @" WHERE zkKreditorZonen.Mandant = @Mandant"
				+ @" AND ((zkKreditorZonen.Kreditor = @Kreditor) OR (zkKreditorZonen.Kreditor = '*'))"
				+ @" AND ((zkKreditorZonenPreislisten.GueltigVon <= @Liefertermin) OR (zkKreditorZonenPreislisten.GueltigVon IS NULL))"
				+ @" AND ((zkKreditorZonenPreislisten.GueltigVon IS NULL AND NOT EXISTS (SELECT 1"
				+ @" FROM abaZusatzkostenKreditorZonenPreislisten zkKreditorZonenPreislisten3 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" WHERE zkKreditorZonenPreislisten3.Mandant = zkKreditorZonenPreislisten.Mandant"
				+ @" AND zkKreditorZonenPreislisten3.ZonenID = zkKreditorZonenPreislisten.ZonenID"
				+ @" AND zkKreditorZonenPreislisten3.Gruppe = zkKreditorZonenPreislisten.Gruppe"
				+ @" AND zkKreditorZonenPreislisten3.GueltigVon <= @Liefertermin))"
				+ @" OR zkKreditorZonenPreislisten.GueltigVon = "
				+ @" (SELECT MAX(zkKreditorZonenPreislisten2.GueltigVon) "
				+ @" FROM abaZusatzkostenKreditorZonenPreislisten zkKreditorZonenPreislisten2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" WHERE zkKreditorZonenPreislisten2.Mandant = zkKreditorZonenPreislisten.Mandant"
				+ @" AND zkKreditorZonenPreislisten2.ZonenID = zkKreditorZonenPreislisten.ZonenID"
				+ @" AND zkKreditorZonenPreislisten2.Gruppe = zkKreditorZonenPreislisten.Gruppe"
				+ @" AND ((zkKreditorZonenPreislisten2.GueltigVon <= @Liefertermin) OR (zkKreditorZonenPreislisten2.GueltigVon IS NULL))"
				+ @" ) )"
				+ @" AND ((zkKreditorZonenPlz.Land = @Land) OR (zkKreditorZonenPlz.Land = '*'))"
				+ @" AND ((REPLACE(zkKreditorZonenPlz.PlzVon, '*', '') <= @Postleitzahl) OR (zkKreditorZonenPlz.PlzVon = '*'))";
			// Applies the same most-specific PlzVon narrowing per Gruppe and Land as
			// BelegZusatzkostenZonenReader.
			cmdText += @" AND (REPLACE(zkKreditorZonenPlz.PlzVon, '*', '') = "
				+ @" (SELECT MAX(REPLACE(zkKreditorZonenPlz2.PlzVon, '*', '')) "
				+ @" FROM abaZusatzkostenKreditorZonenPlz zkKreditorZonenPlz2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" WHERE zkKreditorZonenPlz2.Mandant = zkKreditorZonenPlz.Mandant"
				+ @" AND zkKreditorZonenPlz2.ZonenID"
				+ @" IN (SELECT ID FROM abaZusatzkostenKreditorZonen zkKreditorZonen2 " + WawiTools.GetWithHint(WawiTools.HintType.ReadUncommitted) + @" "
				+ @" WHERE zkKreditorZonen2.Mandant = zkKreditorZonen.Mandant AND zkKreditorZonen2.Gruppe = zkKreditorZonen.Gruppe)"
				+ @" AND zkKreditorZonenPlz2.Land = zkKreditorZonenPlz.Land"
				+ @" AND ((REPLACE(zkKreditorZonenPlz2.PlzVon, '*', '') <= @Postleitzahl) OR (zkKreditorZonenPlz2.PlzVon = '*'))"
				+ @" ) )"
				;
			// Within each zone, price lists are ordered by GueltigVon. In SQL Server's ascending
			// order, a NULL GueltigVon sorts first.
			cmdText += @" ORDER BY zkKreditorZonen.Zone, zkKreditorZonenPreislisten.GueltigVon";

			// Parameter
			var prms = new
			{
				Mandant = man.Id,
				Kreditor = kreditor,
				Liefertermin = beleg.Liefertermin,
				Land = land,
				Postleitzahl = plz
			};

			// DataReader
			IDataReader dr = man.MainDevice.ExecuteReader(cmdText, prms);

			// Return DataReader
			return dr;
		}

		#endregion


		#region GetZusatzkostenKreditorZonenPreislistenPosItems

		/// <summary>
		/// Hands off to ZusatzkostenKreditorZonenPreislistenPosItemData to load the positions of
		/// one price list.
		/// </summary>
		public static IList<ZusatzkostenKreditorZonenPreislistenPosItem> GetZonenPreislistenPosItems(Mandant man, int preislistenId)
		{
			return ZusatzkostenKreditorZonenPreislistenPosItemData.GetPreislistenPosList(man, man.Id, preislistenId);
		}

		#endregion


		#region GetKontoArtikelItems

		/// <summary>
		/// Hands off to ZusatzkostenKontoArtikelItemData, forwarding every filter value unchanged.
		/// </summary>
		public static IList<ZusatzkostenKontoArtikelItem> GetKontoArtikelItems(Mandant man, int zusatzkostenKontoId, string artikelnummer, string kostenart, string kreditor)
		{
			return ZusatzkostenKontoArtikelItemData.GetKontoArtikelList(man, man.Id, zusatzkostenKontoId, artikelnummer, kostenart, kreditor);
		}

		#endregion
	}
}
