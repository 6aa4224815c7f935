/*
 * Reads Vorgaenge and their positions through Dapper with T-SQL queries and turns open quantities
 * into a new MdeBeleg held in memory. The flag vk selects the VK or EK table set and the account
 * kind D or K in every query. GetItem and SearchOpened serve lookup and paged search.
 * GenerateSollBeleg takes positions either from one Vorgang through GetItem or from all open
 * Vorgaenge of a recipient, and builds one MDE position per article variant with one reference per
 * open Vorgang position. All methods run on the caller's connection and transaction and keep no
 * state.
 */
using Dapper;
using belnetor.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data;

public class VorgangData
{
	/// <summary>
	/// Loads the Vorgang head, with the address taken from its linked Belege, and then all of its
	/// positions. Because distinct runs over every linked Beleg, Belege with differing address
	/// fields yield several rows, and QueryFirstOrDefault takes the first of them with no ordering.
	/// When no row matches, the method returns null before the position query runs.
	/// </summary>
	public static VorgangItem GetItem(IDbConnection conn, IDbTransaction trans, short manId, bool vk, int vorId)
	{
		var ab = vk ? "VK" : "EK";
		var dk = vk ? "D" : "K";
		// Through isnull, each Gruppen join falls back to the raw Beleg column when no group row
		// of type 6, 40008 or 40011 exists.
		string query =
			"select distinct v.VorID, v.Mandant, v.Matchcode, v.Empfaenger, v.GGErfuellt, " +
			(vk ? "v.Projektnummer" : "null") + " as Projektnummer, " +
			"k.Matchcode KtoMatchcode, " +
			"b.A1AdressNr, " +
			"b.A1Anrede, " +
			"b.A1Name1, " +
			"b.A1Name2, " +
			"b.A1Zusatz, " +
			"b.A1Strasse, " +
			"b.A1PLZ, " +
			"b.A1Ort, " +
			"isnull(gLand.Bezeichnung, b.A1Land) as A1Land, " +
			"isnull(gVers.Bezeichnung, b.Versand) as Versandart, " +
			"isnull(gLief.Bezeichnung, b.Lieferbedingung) as Lieferbedingung " +
			$"from ELBELOR{ab}Vorgaenge v " +
			$"inner join ELBELORKontokorrent k on v.Mandant = k.Mandant and v.Empfaenger = k.Kto " +
			$"inner join ELBELOR{ab}BelegeVorgaenge bv on bv.Mandant = v.Mandant and bv.VorID = v.VorID " +
			$"inner join ELBELOR{ab}Belege b on b.Mandant = bv.Mandant and b.BelID = bv.BelID " +
			"left join ELBELORGruppen gLand on gLand.Gruppe = b.A1Land and gLand.Typ = 6 " +
			"left join ELBELORGruppen gVers on gVers.Mandant = b.Mandant and gVers.Gruppe = b.Versand and gVers.Typ = 40008 " +
			"left join ELBELORGruppen gLief on gLief.Mandant = b.Mandant and gLief.Gruppe = b.Lieferbedingung and gLief.Typ = 40011 " +
			"where v.Mandant = @manId and k.KtoArt = '" + dk + "' and v.VorID = @vorId";
		var item = conn.QueryFirstOrDefault<VorgangItem>(query, new { manId = manId, VorId = vorId }, trans);
		if (item == null)
		{
			return null;
		}

		// Both correlated subqueries share their joins, filter and order, so they read from the
		// Beleg with the lowest BelID whose Belegart has GGBestellt = -1 and GGBestelltWirkung =
		// 1. Both are null when no such Beleg exists.
		query =
			"select vp.*, (select top 1 bp.BelPosID from ELBELOR" + ab + "BelegePositionen bp" +
			"   inner join ELBELOR" + ab + "Belege b on b.Mandant = bp.Mandant and b.BelID = bp.BelID" +
			"   inner join ELBELOR" + ab + "Belegarten ba on ba.Kennzeichen = b.Belegkennzeichen" +
			"   where bp.Mandant = vp.Mandant and bp.VorPosID = vp.VorPosID and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1" +
			"   order by b.BelID) as ReferenzBelPosIdBestellt, " +
			"(select top 1 bp.BelID from ELBELOR" + ab + "BelegePositionen bp" +
			"   inner join ELBELOR" + ab + "Belege b on b.Mandant = bp.Mandant and b.BelID = bp.BelID" +
			"   inner join ELBELOR" + ab + "Belegarten ba on ba.Kennzeichen = b.Belegkennzeichen" +
			"   where bp.Mandant = vp.Mandant and bp.VorPosID = vp.VorPosID and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1" +
			"   order by b.BelID) as ReferenzBelIdBestellt";
		query += " from ELBELOR" + ab + "VorgaengePositionen vp where vp.Mandant = @manId and vp.VorId = @vorId";
		item.Positionen = conn.Query<VorgangPositionItem>(query, new { manId = manId, VorId = vorId }, trans).ToList();

		return item;
	}

	/// <summary>
	/// Returns the positions of every Vorgang of one recipient where neither the head nor the
	/// position has GGErfuellt = -1. Only for vk, a third subquery fills
	/// ReferenzBelPosStIdBestellt; for EK that column is not selected.
	/// </summary>
	private static IEnumerable<VorgangPositionItem> GetOpenedVorgangPositionen(IDbConnection conn, IDbTransaction trans, short manId, bool vk, string empfaenger, int validDays)
	{
		var ab = vk ? "VK" : "EK";

		string query =
			"select vp.*, (select top 1 bp.BelPosID from ELBELOR" + ab + "BelegePositionen bp" +
			"   inner join ELBELOR" + ab + "Belege b on b.Mandant = bp.Mandant and b.BelID = bp.BelID" +
			"   inner join ELBELOR" + ab + "Belegarten ba on ba.Kennzeichen = b.Belegkennzeichen" +
			"   where bp.Mandant = vp.Mandant and bp.VorPosID = vp.VorPosID and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1" +
			"   order by b.BelID) as ReferenzBelPosIdBestellt, " +
			"(select top 1 bp.BelID from ELBELOR" + ab + "BelegePositionen bp" +
			"   inner join ELBELOR" + ab + "Belege b on b.Mandant = bp.Mandant and b.BelID = bp.BelID" +
			"   inner join ELBELOR" + ab + "Belegarten ba on ba.Kennzeichen = b.Belegkennzeichen" +
			"   where bp.Mandant = vp.Mandant and bp.VorPosID = vp.VorPosID and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1" +
			"   order by b.BelID) as ReferenzBelIdBestellt";
		if (vk)
		{
			query += ", (select top 1 bs.BelPosStID from KHKVKBelegeStuecklisten bs" +
				"   inner join KHKVKBelege b on b.Mandant = bs.Mandant and b.BelID = bs.BelID" +
				"   inner join KHKVKBelegarten ba on ba.Kennzeichen = b.Belegkennzeichen" +
				"   where bs.Mandant = vp.Mandant and bs.VorPosStID = vp.VorPosID and ba.GGBestellt = -1 and ba.GGBestelltWirkung = 1" +
				"   order by b.BelID) as ReferenzBelPosStIdBestellt";
		}
		query += $" from ELBELOR{ab}Vorgaenge v " +
				$" inner join ELBELOR{ab}VorgaengePositionen vp on v.Mandant = vp.Mandant and v.VorID = vp.VorID " +
				" where v.Mandant = @manId and v.GGErfuellt != -1 and vp.GGErfuellt != -1 and v.Empfaenger = @empfaenger ";

		// Only a positive validDays limits age: Erstanlage plus validDays days must lie after now,
		// so 30 keeps Vorgaenge created within the last 30 days.
		if (validDays > 0)
		{
			query += " and DATEADD(d, @validDays, v.Erstanlage) > getdate()";
		}

		return conn.Query<VorgangPositionItem>(query, new { manId = manId, empfaenger = empfaenger, validDays = validDays }, trans);
	}

	/// <summary>
	/// With onlyVorgang false, account rows are included, and with includeVorgang true, Vorgang
	/// rows are included. When both parts are present they are joined by union, which also removes
	/// duplicate rows.
	/// </summary>
	public static SearchResult<VorgangItem> SearchOpened(IDbConnection conn, IDbTransaction trans, short manId, bool vk, bool includeVorgang, bool onlyVorgang, bool openVorgang, SearchParameters input)
	{
		var ab = vk ? "VK" : "EK";
		var dk = vk ? "D" : "K";
		// The search text is lowercased and wrapped for like, e.g. "Ab" becomes "%ab%"; a blank
		// text adds no like clause.
		string search = string.IsNullOrWhiteSpace(input.Search) ? null : "%" + input.Search.ToLower() + "%";
		string query = "";
		if (!onlyVorgang)
		{
			// Account rows carry VorId 0 and GGErfuellt 0 and take their address from the delivery
			// fields of Adressen, restricted to accounts with Aktiv = -1.
			query +=
				" select 0 VorId, k.Mandant, null as Matchcode, k.Kto as Empfaenger, 0 as GGErfuellt, null as Projektnummer, " +
				$"k.Matchcode KtoMatchcode, k.USER_MdeMemo Memo, " +
				"k.Adresse as A1AdressNr, " +
				"a.Anrede as A1Anrede, " +
				"a.Name1 as A1Name1, " +
				"a.Name2 as A1Name2, " +
				"a.LieferZusatz as A1Zusatz, " +
				"a.LieferStrasse as A1Strasse, " +
				"a.LieferPLZ as A1PLZ, " +
				"a.LieferOrt as A1Ort, " +
				"isnull(gLand.Bezeichnung, a.LieferLand) as A1Land, " +
				"isnull(gVers.Bezeichnung, k.Versand) as Versandart, " +
				"isnull(gLief.Bezeichnung, k.Lieferbedingung) as Lieferbedingung " +
				" from ELBELORKontokorrent k " +
				" inner join ELBELORAdressen a on a.Mandant = k.Mandant and a.Adresse = k.Adresse " +
				" left join ELBELORGruppen gLand on gLand.Gruppe = a.LieferLand and gLand.Typ = 6 " +
				" left join ELBELORGruppen gVers on gVers.Mandant = a.Mandant and gVers.Gruppe = k.Versand and gVers.Typ = 40008 " +
				" left join ELBELORGruppen gLief on gLief.Mandant = a.Mandant and gLief.Gruppe = k.Lieferbedingung and gLief.Typ = 40011 " +
				" where k.Mandant = @manId and k.KtoArt = '" + dk + "' and k.Aktiv = -1";

			if (!string.IsNullOrWhiteSpace(input.Search))
			{
				query += " and (lower(k.Kto) like @search or lower(k.Matchcode) like @search)";
			}
		}

		if (includeVorgang)
		{
			if (!onlyVorgang)
			{
				query += " union ";
			}

			query +=
				" select distinct v.VorID, v.Mandant, v.Matchcode, v.Empfaenger, v.GGErfuellt, " +
					(vk ? "v.Projektnummer" : "null") + " as Projektnummer, " +
					$"k.Matchcode KtoMatchcode, k.USER_MdeMemo Memo , " +
					"b.A1AdressNr, " +
					"b.A1Anrede, " +
					"b.A1Name1, " +
					"b.A1Name2, " +
					"b.A1Zusatz, " +
					"b.A1Strasse, " +
					"b.A1PLZ, " +
					"b.A1Ort, " +
					"isnull(gLand.Bezeichnung, b.A1Land) as A1Land, " +
					"isnull(gVers.Bezeichnung, b.Versand) as Versandart, " +
					"isnull(gLief.Bezeichnung, b.Lieferbedingung) as Lieferbedingung " +
				$" from ELBELOR{ab}Vorgaenge v " +
				$" inner join ELBELORKontokorrent k on v.Mandant = k.Mandant and v.Empfaenger = k.Kto " +
				$" inner join ELBELOR{ab}BelegeVorgaenge bv on bv.Mandant = v.Mandant and bv.VorID = v.VorID " +
				$" inner join ELBELOR{ab}Belege b on b.Mandant = bv.Mandant and b.BelID = bv.BelID " +
				" left join ELBELORGruppen gLand on gLand.Gruppe = b.A1Land and gLand.Typ = 6 " +
				" left join ELBELORGruppen gVers on gVers.Mandant = b.Mandant and gVers.Gruppe = b.Versand and gVers.Typ = 40008 " +
				" left join ELBELORGruppen gLief on gLief.Mandant = b.Mandant and gLief.Gruppe = b.Lieferbedingung and gLief.Typ = 40011 " +
				" where v.Mandant = @manId and k.KtoArt = '" + dk + "' and k.Aktiv = -1";

			// Without openVorgang, fulfilled Vorgaenge are also read and are then filtered after
			// the query.
			if (openVorgang)
			{
				query += " and v.GGErfuellt = 0";
			}

			if (!string.IsNullOrWhiteSpace(input.Search))
			{
				query += " and (lower(k.Kto) like @search or lower(k.Matchcode) like @search or cast(v.VorID as varchar(50)) like @search or lower(v.Matchcode) like @search)";
			}
		}

		var data = conn.Query<VorgangItem>(query, new { manId = manId, search = search }, trans);

		// If any row is unfulfilled, the fulfilled rows are dropped; all rows are kept only when
		// every one is fulfilled. Account rows are never fulfilled, so any account row here
		// removes the fulfilled Vorgaenge.
		var items = data.Any(a => !a.GGErfuellt) ? data.Where(a => !a.GGErfuellt).ToList() : data.ToList();
		if (!string.IsNullOrWhiteSpace(input.Search))
		{
			// Rows whose VorID or Empfaenger equals the search text, ignoring case, are added back
			// even when fulfilled, unless their VorID is already listed. Since every account row
			// has VorID 0, this check treats all account rows as one.
			var selItems = data.Where(a => a.VorID.ToString().ToLower() == input.Search.ToLower()
											 || a.Empfaenger.ToLower() == input.Search.ToLower());
			items.AddRange(selItems.Where(i => !items.Select(a => a.VorID).Contains(i.VorID)));
		}

		// Page 0 counts as page 1, and TotalItems is counted before paging.
		SearchResult<VorgangItem> result = new SearchResult<VorgangItem>()
		{
			Page = input.Page == 0 ? 1 : input.Page,
			PageSize = input.PageSize,
			TotalItems = items.Count()
		};
		// PageSize 0 returns every item; otherwise, e.g., Page 3 with PageSize 20 skips 40 items
		// and takes 20.
		result.Items = input.PageSize == 0 ? items : items.Skip(result.PageSize * (result.Page - 1)).Take(input.PageSize);

		return result;
	}

	/// <summary>
	/// Throws when the Belegart is missing. A positive vorgangId uses that Vorgang's positions, or
	/// none when it is not found; otherwise all open positions of empfaenger within validDays are
	/// used.
	/// </summary>
	public static MdeBeleg GenerateSollBeleg(IDbConnection conn, IDbTransaction trans, short manId, bool vk, string empfaenger, int vorgangId, int validDays, string belegkennzeichen)
	{
		var belegart = MdeBelegartenData.Get(conn, trans, manId, belegkennzeichen) ?? throw new Exception("Belegart " + belegkennzeichen + " nicht gefunden");

		var items = Enumerable.Empty<VorgangPositionItem>();
		if (vorgangId > 0)
		{
			var vorgangItem = GetItem(conn, trans, manId, vk, vorgangId);
			if (vorgangItem != null)
			{
				items = vorgangItem.Positionen;
			}
		}
		else
		{
			items = GetOpenedVorgangPositionen(conn, trans, manId, vk, empfaenger, validDays);
		}

		var beleg = new MdeBeleg()
		{
			Mandant = manId,
			MdeBelID = long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff")),
			MdeBelegart = belegart.Bezeichnung,
			MdeErfassungBeginn = DateTime.Now,
			MdeBelegkennzeichen = belegart.Kennzeichen,
			Belegkennzeichen = belegart.StandardBelegartKennzeichen,
			Belegart = belegart.StandardBelegartBezeichnung,
			Belegdatum = DateTime.Now,
			MdeErfasser = Environment.MachineName,
			Bearbeiter = Environment.MachineName,
			Belegjahr = (short)DateTime.Now.Year,
			MachineID = Environment.MachineName,
			IstSollBeleg = -1
		};
		beleg.UserDefinedFields = UserDefinedFieldsProvider.Get(conn, null, beleg.UserDefinedFieldsClassName);
		beleg.Empfaenger = empfaenger;

		// Exactly one distinct VorID gives a Beleg tied to that Vorgang. Zero or several,
		// including no positions at all, mark it as a Sammelbeleg with VorgangID -1.
		if (items.DistinctBy(a => a.VorID).Count() != 1)
		{
			beleg.IstSammelbeleg = -1;
			beleg.VorgangID = -1;
		}
		else
		{
			beleg.IstSammelbeleg = 0;

			beleg.VorgangID = beleg.VorgangID = items
				.DistinctBy(a => a.VorID)
				.Select(a => a.VorID)
				.FirstOrDefault();
		}

		// EK is checked before VK, so a Referenzfeld containing both ends up as VK.
		if (!string.IsNullOrWhiteSpace(belegart.Referenzfeld))
		{
			if (belegart.Referenzfeld.ToUpper().Contains("EK"))
			{
				beleg.ReferenzTyp = "EK";
			}
			if (belegart.Referenzfeld.ToUpper().Contains("VK"))
			{
				beleg.ReferenzTyp = "VK";
			}
		}

		if (beleg.MachineID.Length > 50)
		{
			beleg.MachineID = beleg.MachineID.Substring(0, 50);
		}

		// Each article and variant group takes the next number. The counter rises even for groups
		// dropped later, so kept positions can have gaps, e.g. 1 and 3.
		var position = beleg.Positionen.Any() ? beleg.Positionen.Max(p => p.MdeBelPosID) : 0;
		foreach (var item in items.GroupBy(a => new { a.Artikelnummer, a.AuspraegungID }))
		{
			position += 1;
			var pos = GenerateBelegPosition(conn, trans, manId, belegart, beleg, item.Key.Artikelnummer, item.Key.AuspraegungID, position);
			pos.Referenzen.Clear();

			// Only unfulfilled positions with Bestellt - Geliefert + Retour above 0 become
			// references, with nulls counting as 0; e.g. 10 ordered, 7 delivered and 1 returned
			// give 4.
			foreach (var refPos in item.Where(a => !a.GGErfuellt && (a.GGBestellt ?? 0) - (a.GGGeliefert ?? 0) + (a.GGRetour ?? 0) > 0))
			{
				var rpos = GenerateReferenzBelegPosition(beleg, refPos, pos);
				if (rpos.MengeBasis != 0)
				{
					pos.Referenzen.Add(rpos);
				}
			}

			// The position quantities are the sums over its references, and a group left with no
			// open quantity is not added to the Beleg.
			pos.Menge = pos.Referenzen.Sum(a => a.Menge);
			pos.MengeBasis = pos.Referenzen.Sum(a => a.MengeBasis);

			if (pos.MengeBasis != 0)
			{
				beleg.Positionen.Add(pos);
			}
		}

		return beleg;
	}

	/// <summary>
	/// Builds an article position for one variant, with a Belegart MengeArt of -1 turned into 2. It
	/// throws KeyNotFoundException when the article, or its variant with that AuspraegungID, is not
	/// found.
	/// </summary>
	private static MdeBelegPosition GenerateBelegPosition(IDbConnection conn, IDbTransaction trans, short manId, MdeBelegartenItem belegart, MdeBeleg beleg, string artikelnummer, int? auspraegungId, int mdeBelPosId)
	{
		MdeBelegPosition result = new()
		{
			Parent = beleg,
			MdeErfassungBeginn = DateTime.Now,
			MengeArt = (ArtikelMengenart)(belegart.MengeArt == -1 ? 2 : (short)belegart.MengeArt),
			PosType = MdePositionsType.Artikel,
			SperrStatus = 0
		};
		result.UserDefinedFields = UserDefinedFieldsProvider.Get(conn, null, result.UserDefinedFieldsClassName);

		var artikel = ArtikelData.Get(conn, trans, manId, new[] { artikelnummer }).FirstOrDefault()
							?? throw new KeyNotFoundException($"Artikelnummer: '{artikelnummer}' not found");
		var variante = artikel.Varianten.FirstOrDefault(a => a.AuspraegungID == auspraegungId)
							?? throw new KeyNotFoundException($"Artikelnummer: '{artikelnummer}:{auspraegungId}' not found");

		result.SetArtikel(artikel, variante, result.MengeArt.GetValueOrDefault());
		result.MdeBelPosID = mdeBelPosId;

		return result;
	}

	private static MdeBelegPositionReferenz GenerateReferenzBelegPosition(MdeBeleg beleg, VorgangPositionItem item, MdeBelegPosition mdePos)
	{
		// Computes the same open quantity that GenerateSollBeleg filters on, so from that caller
		// it is always positive.
		var mdeMenge = new MengePosition
		{
			MengeBasis = (item.GGBestellt ?? 0)
						 - (item.GGGeliefert ?? 0)
						 + (item.GGRetour ?? 0)
		};

		// Links the reference to the new Beleg and position IDs and to the Vorgang position, and
		// derives Menge from MengeBasis through the position's calculator.
		return new MdeBelegPositionReferenz
		{
			Parent = mdePos,
			MdeBelID = beleg.MdeBelID,
			MdeBelPosID = mdePos.MdeBelPosID,
			VorPosID = item.VorPosID,
			ReferenzBelID = item.ReferenzBelIdBestellt,
			ReferenzBelPosID = item.ReferenzBelPosIdBestellt,
			ReferenzBelPosStID = item.ReferenzBelPosStIdBestellt,
			ReferenzTyp = beleg.ReferenzTyp,
			MengeBasis = mdeMenge.MengeBasis,
			Menge = mdePos.MengenCalculator.GetMenge(mdeMenge.MengeBasis, mdePos.MengeArt.GetValueOrDefault(), false)
		};
	}
}
