/*
 * Reads, writes, deletes and copies analysis-characteristic rows for accounts and articles in
 * three tables: one for master data keyed by ID, and one each for purchase and sales keyed by
 * Mandant, BelPosID, StID and MerkmalID. The AbfBereich value chooses the table. Get and GetList
 * set it on each loaded item, and the Abf overloads of Save and Delete read it again, so an item
 * must keep that value between loading and writing. Every read attaches the matching
 * characteristic from AnalysenMerkmaleData. The clause builders return finished SQL text from a
 * command, and the Abf Delete runs that text.
 */
using belnetor.RENROZO.Chargen;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using Dapper;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
	/// <summary>
	/// Abfragen von abaVkArtAnalysenMerkmaleKto
	/// </summary>
	public static class ArtikelAnalysenMerkmaleKtoData
	{
		/// <summary>
		/// Property names left out of master-data inserts and updates, made of the item's own
		/// ignore list plus Testmethode.
		/// </summary>
		private static readonly string SqlIgnorePropertiesStamm = string.Join(",", ArtikelAnalysenMerkmaleKtoItem.IgnorePropertiesStammdaten, "Testmethode");

		/// <summary>
		/// Same idea for the purchase and sales upsert, which also leaves out ID, so the identity
		/// column is never written there.
		/// </summary>
		private static readonly string SqlIgnorePropertiesEkVk = string.Join(",", ArtikelAnalysenMerkmaleKtoItem.IgnorePropertiesEkVk, "Testmethode", "ID");

		private static readonly string SqlReadOnlyProperties = ArtikelAnalysenMerkmaleKtoItem.SqlReadOnlyProperties;

		#region ArtikelAnalysenMerkmaleKtoItem

		private const string Table = "abaArtikelAnalysenMerkmaleKto";

		private const string TableEk = "abaEkArtAnalysenMerkmaleKto";

		private const string TableVk = "abaVkArtAnalysenMerkmaleKto";

		/// <summary>
		/// ArtikelAnalysenMerkmaleKto Stammdaten holen. Nutzt das MainDevice.
		/// </summary>
		public static ArtikelAnalysenMerkmaleKtoItem Get(Mandant man, int id)
		{
			// The readuncommitted hint reads without waiting for locks, so a row from a
			// transaction that is not yet committed can be returned.
			var sql = "SELECT * FROM " + Table + " with (readuncommitted) " + "WHERE ID = @id ";
			// QueryFirstOrDefault yields null when no row has this ID, and the method then returns
			// null at once.
			var item = man.MainDevice.QueryFirstOrDefault<ArtikelAnalysenMerkmaleKtoItem>(sql, new { id });
			if (item == null)
				return null;

			// The characteristic is looked up by the row's MerkmalID; if the lookup gives null,
			// AnalysenMerkmal stays unset and the item is still returned.
			var mm = AnalysenMerkmaleData.Get(man, item.MerkmalID);
			if (mm != null)
				item.AnalysenMerkmal = (global::belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)mm.Clone();

			return item;
		}

		/// <summary>
		/// ArtikelAnalysenMerkmaleKto nach Bereich laden; nur der Bereich Stammdaten wird unterstützt. Nutzt das MainDevice.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="id"></param>
		/// <param name="abfBereich"></param>
		/// <returns></returns>
		public static ArtikelAnalysenMerkmaleKtoItemAbf Get(Mandant man, int id, ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich abfBereich)
		{
			string tableBase;
			// Only the master-data range is accepted; purchase or sales raise
			// NotSupportedException before any query runs.
			switch (abfBereich)
			{
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm:
					tableBase = Table;
					break;
				default:
					throw new NotSupportedException(string.Format("Bereich '{0}' (Einkauf/Verkauf) hier nicht unterstützt.", abfBereich));
			}
			var sql = $"SELECT * FROM {tableBase} with (readuncommitted) " + "WHERE ID = @id ";

			var item = man.MainDevice.QueryFirstOrDefault<ArtikelAnalysenMerkmaleKtoItemAbf>(sql, new { id });
			if (item == null)
				return null;

			// AbfBereich is set to the master-data range, so a later Save or Delete of this item
			// goes to the master table with the ID key.
			item.AbfBereich = ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm;
			var mm = AnalysenMerkmaleData.Get(man, item.MerkmalID);
			if (mm != null)
				item.AnalysenMerkmal = (global::belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)mm.Clone();

			return item;
		}

		/// <summary>
		/// ArtikelAnalysenMerkmalKto-Liste aller vorhandenen Besonderheiten. Nutzt das MainDevice.
		/// <para>Zusätzlich wird bereits das Merkmal mit beladen, sodann erst Merkmalsauspraegungen bzw. Merkmal MerkmalEigenschaftenMaske ausgewertet werden können.</para>
		/// <para>Die Artikelgruppe und Artikelnummer der Besonderheiten werden NICH (sic!) ausgewertet.</para>
		/// </summary>
		public static IEnumerable<ArtikelAnalysenMerkmaleKtoItemAbf> GetList(Mandant man, int belPosId, int stId, ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich abfBereich)
		{
			string tableBase;
			// Only purchase and sales are accepted, the reverse of the single-item Get; master
			// data raises NotSupportedException.
			switch (abfBereich)
			{
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichEinkauf:
					tableBase = TableEk;
					break;
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichVerkauf:
					tableBase = TableVk;
					break;
				default:
					throw new NotSupportedException(string.Format("Bereich '{0}' (Stammdaten) hier nicht unterstützt.", abfBereich));
			}
			// The rows are matched by tenant, document position and StID, so a position can yield
			// several characteristic rows.
			var sql = $"SELECT * FROM {tableBase} with (readuncommitted) " + "WHERE Mandant = @Mandant AND BelPosID = @BelPosID AND StID = @StID ";

			// Das MainDevice (Stamm-Ebene) verwenden; Ebene der EK/VK-MerkmaleKto-Tabellen.
			var items = man.MainDevice.Query<ArtikelAnalysenMerkmaleKtoItemAbf>(sql, new { Mandant = man.Id, belPosId, stId }, buffered: true);
			// With buffered set to true Dapper returns a materialised list, so the AbfBereich and
			// AnalysenMerkmal values set in this loop remain on the returned items; an unbuffered
			// result would query again when enumerated and lose them.
			foreach (var item in items)
			{
				// The items are marked with the range of the EK/VK table they come from; a
				// later Save or Delete uses this value to choose the table.
				item.AbfBereich = abfBereich;

				// One characteristic lookup runs for each row, so the list costs one query plus
				// one lookup per row.
				var mm = AnalysenMerkmaleData.Get(man, item.MerkmalID);
				if (mm != null)
					item.AnalysenMerkmal = (global::belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)mm.Clone();
			}
			return items;
		}

		/// <summary>
		/// ArtikelAnalysenMerkmaleKtoItem-Stammdaten schreiben. Nutzt das MainDevice.
		/// </summary>
		public static void Save(Mandant man, ArtikelAnalysenMerkmaleKtoItem item)
		{
			// Read-only and ignored properties are joined into one comma list that tells the SQL
			// builder which properties to leave out.
			var ignoreProps = string.Join(",", SqlReadOnlyProperties, SqlIgnorePropertiesStamm);
			// ID 0 marks a new row, which is inserted; any other ID updates the existing row with
			// that ID.
			if (item.ID == 0)
			{
				// SCOPE_IDENTITY() in the same batch returns the identity value created by this
				// insert, and ExecuteScalar reads it back into item.ID, so a second Save of the
				// same item updates instead of inserting again.
				var sqlInsert = SqlBuilder.GetSqlInsertString<ArtikelAnalysenMerkmaleKtoItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, null, ignoreProps) + "; SELECT SCOPE_IDENTITY();";
				item.ID = man.MainDevice.ExecuteScalar<int>(sqlInsert, item);
			}
			else
			{
				var sqlUpdate = SqlBuilder.GetSqlUpdateString<ArtikelAnalysenMerkmaleKtoItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, "ID = @ID", ignoreProps);
				man.MainDevice.Execute(sqlUpdate, item);
			}
		}

		/// <summary>
		/// ArtikelAnalysenMerkmaleKtoItem-EK/VK/Besonderheiten schreiben.
		/// <para>Die Tabelle aus item.AbfBereich.</para>
		/// </summary>
		public static void Save(Mandant man, ArtikelAnalysenMerkmaleKtoItemAbf item)
		{
			string tableName;
			// Any range other than purchase or sales is passed to the master-data Save through the
			// base type, which then inserts or updates by ID.
			switch (item.AbfBereich)
			{
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichEinkauf:
					tableName = TableEk;
					break;
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichVerkauf:
					tableName = TableVk;
					break;
				default:
					Save(man, item as ArtikelAnalysenMerkmaleKtoItem);
					return;
			}
			var ignoreProps = string.Join(",", SqlReadOnlyProperties, SqlIgnorePropertiesEkVk);

			// The upsert matches on Mandant, BelPosID, StID and MerkmalID. Each position holds at
			// most one row per characteristic through this path, and ID plays no part.
			var updateClause = GetKtoMerkmaleClauseParamterText(item.AbfBereich);
			var sql = SqlBuilder.GetSqlUpsertString<ArtikelAnalysenMerkmaleKtoItemAbf>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), tableName, updateClause, null, ignoreProps);
			man.MainDevice.Execute(sql, item);
		}

		/// <summary>
		/// ArtikelAnalysenMerkmaleKtoItem löschen. Nutzt das MainDevice.
		/// </summary>
		public static void Delete(Mandant man, ArtikelAnalysenMerkmaleKtoItem item)
		{
			// Deletes only by ID; an item with ID 0 matches no row.
			var sql = "DELETE FROM " + Table + " WHERE ID = @ID";
			man.MainDevice.Execute(sql, new { item.ID });
		}

		/// <summary>
		/// ArtikelAnalysenMerkmaleKtoItem-EK/VK/Besonderheiten löschen.
		/// </summary>
		public static void Delete(Mandant man, ArtikelAnalysenMerkmaleKtoItemAbf item)
		{
			// The WHERE text comes from the same key rules as the upsert, with the values already
			// placed in the SQL.
			var where = GetKtoMerkmaleClause(man, item);
			string tableName;
			// The default branch uses the master table, which agrees with the ID-only clause built
			// for the master-data range.
			switch (item.AbfBereich)
			{
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichEinkauf:
					tableName = TableEk;
					break;
				case ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichVerkauf:
					tableName = TableVk;
					break;
				default:
					tableName = Table;
					break;
			}
			var sql = "DELETE FROM " + tableName + " WHERE " + where;

			// holen der String-SQL, damit über eigenes Device das Dynmaische SQL geparsed werden kann
			var command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
			command.ExecuteNonQuery();
		}

		/// <summary>
		/// Copies every characteristic row of the source account, optionally limited to a range of
		/// article numbers, to the target account and account group in one INSERT ... SELECT, and
		/// returns the number of inserted rows.
		/// </summary>
		public static int CopyAnalysenMerkmaleKto(Mandant man, string ktoQuelle, string artikelnummerQuelleVon, string artikelnummerQuelleBis, string ktoZiel, string ktoGruppeZiel)
		{
			// A null or empty source account raises ArgumentNullException, so the copy never runs
			// without an account filter.
			if (string.IsNullOrEmpty(ktoQuelle))
				throw new ArgumentNullException(nameof(ktoQuelle));
			var ktoMerkmaleWhere = "abaArtikelAnalysenMerkmaleKto.Mandant = @Mandant AND abaArtikelAnalysenMerkmaleKto.Kto = @KtoQuelle";
			// Each bound is added only when given, and both are inclusive. For example von "1000"
			// and bis empty gives Artikelnummer >= '1000' with no upper limit.
			if (!string.IsNullOrEmpty(artikelnummerQuelleVon))
				ktoMerkmaleWhere += " AND abaArtikelAnalysenMerkmaleKto.Artikelnummer >= @ArtikelnummerQuelleVon";
			if (!string.IsNullOrEmpty(artikelnummerQuelleBis))
				ktoMerkmaleWhere += " AND abaArtikelAnalysenMerkmaleKto.Artikelnummer <= @ArtikelnummerQuelleBis";
			// Rows the target already has are skipped: same tenant, target group and account,
			// article group, article number, variant and MerkmalID. ISNULL makes null and empty
			// text equal and null and 0 equal, so running the copy again inserts nothing.
			ktoMerkmaleWhere += " AND NOT EXISTS " +
				"(" +
				"  SELECT 1 FROM abaArtikelAnalysenMerkmaleKto t " +
				"  WHERE t.Mandant = @Mandant " +
				"   AND ISNULL(t.KtoGruppe, '') = ISNULL(@KtoGruppeNeu, '') " +
				"   AND ISNULL(t.Kto, '') = ISNULL(@KtoNeu, '') " +
				"   AND ISNULL(t.Artikelgruppe, '') = ISNULL(abaArtikelAnalysenMerkmaleKto.Artikelgruppe, '')" +
				"  AND ISNULL(t.Artikelnummer, '') = ISNULL(abaArtikelAnalysenMerkmaleKto.Artikelnummer, '')" +
				"  AND ISNULL(t.AuspraegungID, 0) = ISNULL(abaArtikelAnalysenMerkmaleKto.AuspraegungID, 0)" +
				"  AND t.MerkmalID = abaArtikelAnalysenMerkmaleKto.MerkmalID " +
				")";
			var sqlSelectInsert = "INSERT INTO dbo.abaArtikelAnalysenMerkmaleKto (Mandant " +
				", KtoGruppe " +
				", Kto " +
				", Artikelgruppe " +
				", Artikelnummer " +
				", AuspraegungID " +
				", MerkmalID " +
				", IstDruckMerkmal " +
				", AnalyseIntervall " +
				", AnalyseIntervallCounter " +
				", ToleranzAbsolutMinNum " +
				", ToleranzAbsolutMaxNum " +
				", ToleranzAbsolutMinText " +
				", ToleranzAbsolutMaxText " +
				", ToleranzAbsolutMinDate " +
				", ToleranzAbsolutMaxDate " +
				", SollwertNum " +
				", SollwertText " +
				", SollwertDate " +
				", AnalyseIntervallModus " +
				", PflichtwertModus) " +
				"SELECT Mandant " +
				", @KtoGruppeNeu AS KtoGruppe " +
				", @KtoNeu AS Kto " +
				", Artikelgruppe " +
				", Artikelnummer " +
				", AuspraegungID " +
				", MerkmalID " +
				", IstDruckMerkmal " +
				", AnalyseIntervall " +
				", AnalyseIntervallCounter " +
				", ToleranzAbsolutMinNum " +
				", ToleranzAbsolutMaxNum " +
				", ToleranzAbsolutMinText " +
				", ToleranzAbsolutMaxText " +
				", ToleranzAbsolutMinDate " +
				", ToleranzAbsolutMaxDate " +
				", SollwertNum " +
				", SollwertText " +
				", SollwertDate " +
				", AnalyseIntervallModus " +
				", PflichtwertModus " +
				" FROM abaArtikelAnalysenMerkmaleKto" +
				" WHERE " + ktoMerkmaleWhere +
				// nur zur Übersichtlicheren Protokollierung
				" ORDER BY abaArtikelAnalysenMerkmaleKto.Artikelnummer, abaArtikelAnalysenMerkmaleKto.MerkmalID";

			// Anonymous-object property names must match the @ names in the SQL, because Dapper
			// binds the parameters by name.
			var param = new
			{
				Mandant = man.Id,
				KtoQuelle = ktoQuelle,
				ArtikelnummerQuelleVon = artikelnummerQuelleVon,
				ArtikelnummerQuelleBis = artikelnummerQuelleBis,
				KtoGruppeNeu = ktoGruppeZiel,
				KtoNeu = ktoZiel
			};
			return man.MainDevice.Execute(sqlSelectInsert, param);
		}

		/// <summary>
		/// Copies the characteristic rows of one article and variant under an account to every
		/// variant of each batch-managed article of the tenant, optionally limited to a range of
		/// target article numbers, and returns the number of inserted rows.
		/// </summary>
		public static int CopyAnalysenMerkmaleArtikel(Mandant man, string kto, string artikelnummer, int? auspraegungId, string artikelnummerZielVon, string artikelnummerZielBis)
		{
			// An empty or null account raises ArgumentNullException before any SQL is built.
			if (string.IsNullOrEmpty(kto))
				throw new ArgumentNullException(nameof(kto));
			// This local is always null and is bound to @ArtikelgruppeZiel, so copied rows get a
			// null Artikelgruppe, and the duplicate check compares the target's Artikelgruppe with
			// empty text.
			string ktoGruppeZiel = null;
			// A null auspraegungId is compared as 0, so a source row with a null variant and a
			// passed 0 both match.
			var ktoMerkmaleWhere = "abaArtikelAnalysenMerkmaleKto.Mandant = @Mandant AND abaArtikelAnalysenMerkmaleKto.Kto = @Kto AND abaArtikelAnalysenMerkmaleKto.Artikelnummer = @Artikelnummer AND ISNULL(abaArtikelAnalysenMerkmaleKto.AuspraegungID, 0) = ISNULL(@AuspraegungId, 0)";
			// Only articles whose Chargenpflicht is set and not 0 receive copies.
			ktoMerkmaleWhere += " AND ISNULL(ELBELORArtikel.Chargenpflicht, 0) != 0";
			if (!string.IsNullOrEmpty(artikelnummerZielVon))
				ktoMerkmaleWhere += " AND ELBELORArtikel.Artikelnummer >= @ArtikelnummerZielVon";
			if (!string.IsNullOrEmpty(artikelnummerZielBis))
				ktoMerkmaleWhere += " AND ELBELORArtikel.Artikelnummer <= @ArtikelnummerZielBis";
			ktoMerkmaleWhere += " AND NOT EXISTS " +
				"(" +
				"  SELECT 1 FROM abaArtikelAnalysenMerkmaleKto t " +
				"  WHERE t.Mandant = @Mandant " +
				"   AND ISNULL(t.Kto, '') = ISNULL(@Kto, '') " +
				"   AND ISNULL(t.KtoGruppe, '') = ISNULL(abaArtikelAnalysenMerkmaleKto.KtoGruppe, '')" +
				"   AND ISNULL(t.Artikelgruppe, '') = ISNULL(@ArtikelgruppeZiel, '') " +
				"   AND ISNULL(t.Artikelnummer, '') = ISNULL(ELBELORArtikelVarianten.Artikelnummer, '')" +
				"   AND ISNULL(t.AuspraegungID, 0) = ISNULL(ELBELORArtikelVarianten.AuspraegungID, 0) " +
				"   AND t.MerkmalID = abaArtikelAnalysenMerkmaleKto.MerkmalID " +
				")";
			var sqlSelectInsert = "INSERT INTO dbo.abaArtikelAnalysenMerkmaleKto (Mandant " +
				", KtoGruppe " +
				", Kto " +
				", Artikelgruppe " +
				", Artikelnummer" +
				", AuspraegungID " +
				", MerkmalID " +
				", IstDruckMerkmal " +
				", AnalyseIntervall " +
				", AnalyseIntervallCounter " +
				", ToleranzAbsolutMinNum " +
				", ToleranzAbsolutMaxNum " +
				", ToleranzAbsolutMinText " +
				", ToleranzAbsolutMaxText " +
				", ToleranzAbsolutMinDate " +
				", ToleranzAbsolutMaxDate " +
				", SollwertNum " +
				", SollwertText " +
				", SollwertDate " +
				", AnalyseIntervallModus " +
				", PflichtwertModus) " +
				"SELECT abaArtikelAnalysenMerkmaleKto.Mandant AS Mandant, KtoGruppe, Kto" +
				", @ArtikelgruppeZiel AS Artikelgruppe " +
				", ELBELORArtikelVarianten.Artikelnummer AS Artikelnummer" +
				", ELBELORArtikelVarianten.AuspraegungID AS AuspraegungID" +
				", MerkmalID, IstDruckMerkmal" +
				", AnalyseIntervall, AnalyseIntervallCounter" +
				", ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, ToleranzAbsolutMinText, ToleranzAbsolutMaxText, ToleranzAbsolutMinDate, ToleranzAbsolutMaxDate" +
				", SollwertNum, SollwertText, SollwertDate" +
				", AnalyseIntervallModus, PflichtwertModus" +
				" FROM abaArtikelAnalysenMerkmaleKto";
			// die INNER JOINS sind teils unnötig, werden aber für alle Fälle (Mandant) angegeben
			sqlSelectInsert += " INNER JOIN ELBELORArtikel " +
				"  ON ELBELORArtikel.Mandant = abaArtikelAnalysenMerkmaleKto.Mandant " +
				" INNER JOIN ELBELORArtikelVarianten " +
				"  ON ELBELORArtikelVarianten.Mandant = ELBELORArtikel.Mandant" +
				" AND ELBELORArtikelVarianten.Artikelnummer = ELBELORArtikel.Artikelnummer";
			// ELBELORArtikel is joined to the source rows by tenant only. Each source row is
			// paired with every eligible article and each of its variants. For example, 3 source
			// rows and 2 eligible articles with 4 variants in total give up to 12 inserts, less
			// those the NOT EXISTS check skips.
			sqlSelectInsert += " WHERE " + ktoMerkmaleWhere +
				// nur zur Übersichtlicheren Protokollierung
				" ORDER BY ELBELORArtikel.Artikelnummer, abaArtikelAnalysenMerkmaleKto.MerkmalID";

			// AuspraegungId is passed as a nullable int, so null goes to SQL as NULL and ISNULL
			// turns it into 0.
			var param = new
			{
				Mandant = man.Id,
				Kto = kto,
				Artikelnummer = artikelnummer,
				AuspraegungId = auspraegungId,
				ArtikelgruppeZiel = ktoGruppeZiel,
				ArtikelnummerZielVon = artikelnummerZielVon,
				ArtikelnummerZielBis = artikelnummerZielBis
			};
			return man.MainDevice.Execute(sqlSelectInsert, param);
		}

		/// <summary>
		/// Same as the overload below with platzhalterIstStern false, so in wildcard mode empty or
		/// null columns act as the wildcard.
		/// </summary>
		public static string GetKtoMerkmaleClause(Mandant man, string ktoGruppe, string kto, string artikelGruppe, string artikel, int auspraegungId, bool ohnePlatzhalter, string tableName = "")
		{
			return GetKtoMerkmaleClause(man, ktoGruppe, kto, artikelGruppe, artikel, auspraegungId, ohnePlatzhalter, false, tableName);
		}

		/// <summary>
		/// Builds a WHERE text for the master table, one criterion per non-empty argument. With
		/// ohnePlatzhalter a column must match exactly; otherwise a row also matches when its
		/// column holds the wildcard, '*' and variant 0 in star mode, or null or empty in the
		/// default mode.
		/// </summary>
		public static string GetKtoMerkmaleClause(Mandant man, string ktoGruppe, string kto, string artikelGruppe, string artikel, int auspraegungId, bool ohnePlatzhalter, bool platzhalterIstStern, string tableName = "")
		{
			var sb = new StringBuilder();
			// $&$ marks each column reference; the marker is later replaced with the given table
			// name or with an empty string.
			sb.Append("$&$Mandant = @Mandant");
			// An argument equal to the empty string adds no criterion for that column; null is not
			// equal to it and adds a criterion. For example artikelGruppe "A1" with kto "" in the
			// default mode gives Mandant = @Mandant AND ((Artikelgruppe = @Artikelgruppe) OR
			// (ISNULL(Artikelgruppe, '') = '')) and no account filter.
			if (artikelGruppe != "")
			{
				if (ohnePlatzhalter)
					sb.Append(" AND $&$Artikelgruppe = @Artikelgruppe");
				else if(platzhalterIstStern)
					sb.Append(" AND (($&$Artikelgruppe = @Artikelgruppe) OR ($&$Artikelgruppe = '*'))");
				else
					sb.Append(" AND (($&$Artikelgruppe = @Artikelgruppe) OR (ISNULL($&$Artikelgruppe, '') = ''))");
			}
			// The variant is tied to the article number: it is filtered only when an article is
			// given, and then always, even when auspraegungId is 0.
			if (artikel != "")
			{
				if (ohnePlatzhalter)
				{
					sb.Append(" AND $&$Artikelnummer = @Artikelnummer");
					sb.Append(" AND $&$AuspraegungID = @AuspraegungID");
				}
				else if (platzhalterIstStern)
				{
					sb.Append(" AND (($&$Artikelnummer = @Artikelnummer) OR ($&$Artikelnummer = '*'))");
					sb.Append(" AND (($&$AuspraegungID = @AuspraegungID) OR ($&$AuspraegungID = 0))");
				}
				else
				{
					sb.Append(" AND (($&$Artikelnummer = @Artikelnummer) OR (ISNULL($&$Artikelnummer, '') = ''))");
					sb.Append(" AND (($&$AuspraegungID = @AuspraegungID) OR (ISNULL($&$AuspraegungID, 0) = 0))");
				}
			}
			if (ktoGruppe != "")
			{
				if (ohnePlatzhalter)
					sb.Append(" AND $&$KtoGruppe = @KtoGruppe");
				else if(platzhalterIstStern)
					sb.Append(" AND (($&$KtoGruppe = @KtoGruppe) OR ($&$KtoGruppe = '*'))");
				else
					sb.Append(" AND (($&$KtoGruppe = @KtoGruppe) OR (ISNULL($&$KtoGruppe, '') = ''))");
			}
			if (kto != "")
			{
				if (ohnePlatzhalter)
					sb.Append(" AND $&$Kto = @Kto");
				else if(platzhalterIstStern)
					sb.Append(" AND (($&$Kto = @Kto) OR ($&$Kto = '*'))");
				else
					sb.Append(" AND (($&$Kto = @Kto) OR (ISNULL($&$Kto, '') = ''))");
			}

			// A null or empty tableName puts the empty string in place of the marker; otherwise
			// tableName is put in its place.
			var sql = string.IsNullOrEmpty(tableName) ? sb.ToString().CustomReplace("", "$&$") : sb.ToString().CustomReplace(tableName, "$&$");

			// The command is only used to fill the parameters into the text and is never executed
			// here.
			var command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
			// All six parameters are added even when the text does not use some of them; Mandant
			// is typed as short.
			command.AppendInParameter("Mandant", typeof(short), man.Id);
			command.AppendInParameter("Artikelnummer", typeof(string), artikel);
			command.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
			command.AppendInParameter("Artikelgruppe", typeof(string), artikelGruppe);
			command.AppendInParameter("Kto", typeof(string), kto);
			command.AppendInParameter("KtoGruppe", typeof(string), ktoGruppe);

			// The returned text carries the values in place of the @ names, so callers can put it
			// into other SQL without passing parameters.
			return command.DynamicSql;
		}

		/// <summary>
		/// Das WHERE-Clause für Keys von EK/VK/Besonderheiten-Merkmalen.
		/// </summary>
		/// <param name="abfBereich"></param>
		/// <returns></returns>
		public static string GetKtoMerkmaleClauseParamterText(ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich abfBereich)
		{
			var sb = new StringBuilder();
			// The master-data range uses the ID; every other value, including any besides purchase
			// and sales, gets the four-column position key.
			if (abfBereich == ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm)
			{
				// @id
				sb.Append("ID = @ID");
			}
			else
			{
				// @Mandant, @BelPosID, @StID, @MerkmalID
				sb.Append("Mandant = @Mandant AND BelPosID = @BelPosID AND StID = @StID AND MerkmalID = @MerkmalID");
			}
			return sb.ToString();
		}

		/// <summary>
		/// Das WHERE-Clause für sämtliche Merkmale (egal ob Stamm oder Ek/Vk/Besonderheiten)
		/// </summary>
		/// <param name="man"></param>
		/// <param name="ktoMerkmal"></param>
		/// <returns></returns>
		public static string GetKtoMerkmaleClause(Mandant man, ArtikelAnalysenMerkmaleKtoItemAbf ktoMerkmal)
		{
			// The key text and the parameters below take the same branch, so each @ name in the
			// text gets exactly one value.
			var sql = GetKtoMerkmaleClauseParamterText(ktoMerkmal.AbfBereich);
			var command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
			if (ktoMerkmal.AbfBereich == ChargenAnalysenEnum.AnalysenMerkmaleAbfBereich.AnaMerkmAbfBereichStamm)
			{
				// @id
				command.AppendInParameter("ID", typeof(int), ktoMerkmal.ID);
			}
			else
			{
				// @Mandant, @BelPosID, @StID, @MerkmalID
				command.AppendInParameter("Mandant", typeof(short), man.Id);
				command.AppendInParameter("BelPosID", typeof(int), ktoMerkmal.BelPosId);
				command.AppendInParameter("StID", typeof(int), ktoMerkmal.StId);
				// When a characteristic is attached, its MerkmalID is used rather than the item's
				// own MerkmalID field.
				if (ktoMerkmal.AnalysenMerkmal != null)
					command.AppendInParameter("MerkmalID", typeof(int), ktoMerkmal.AnalysenMerkmal.MerkmalID);
				else
					command.AppendInParameter("MerkmalID", typeof(int), ktoMerkmal.MerkmalID);
			}

			return command.DynamicSql;
		}
		#endregion ArtikelAnalysenMerkmaleKtoItem
	}
}
