/*
 * Reads and writes resource lists stored as a header table plus a position table, keyed by client,
 * article and characteristic. A resource list is filled from an article's bill of materials. A
 * typical sequence is to select candidates with GetProdStueckliste4Uebernahme, take a variant
 * number from GetNextFreeRessourcenVariante, then insert the header and the positions with that
 * same variant. The delete and clear methods each run two separate statements through
 * GenericDeviceDapper.Execute, and any exception is rethrown to the caller.
 */
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Pps.Data
{
	public static class RessourcenlistenData
	{
		public class Produktionsstueckliste
		{
			public string Artikelnummer;

			public int AuspraegungID;
		}

		public static IEnumerable<Produktionsstueckliste> GetProdStueckliste4Uebernahme(Mandant mandant, string artikelnummerVon, string artikelnummerBis, bool overwrite)
		{
			// The inner joins keep only variants of articles with Stuecklistentyp 1 that have at
			// least one bill-of-material row. DISTINCT collapses the many BOM rows per article
			// into one row per article and characteristic.
			string sql = "SELECT DISTINCT ELBELORArtikelVarianten.Artikelnummer, ELBELORArtikelVarianten.AuspraegungID FROM ELBELORArtikelVarianten WITH (ReadUnCommitted) \r\n INNER JOIN ELBELORArtikel WITH (ReadUnCommitted) \r\n  ON ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant \r\n  AND ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer \r\n  AND ELBELORArtikel.Stuecklistentyp = 1 \r\n INNER JOIN ELBELORArtikelStueckliste WITH (ReadUnCommitted) \r\n  ON ELBELORArtikelStueckliste.Mandant = ELBELORArtikelVarianten.Mandant \r\n  AND ELBELORArtikelStueckliste.Stueckliste = ELBELORArtikelVarianten.Artikelnummer WHERE ELBELORArtikelVarianten.Mandant = @Mandant";
			if (!overwrite)
			{
				// Without overwrite, pairs that already have a resource header are left out. With
				// overwrite, they are returned again.
				sql += "  AND NOT EXISTS (SELECT 1 FROM dbo.ELBELORPpsRessourcenkopf tSub1 WITH (ReadUnCommitted)\r\n                       WHERE tSub1.Mandant = dbo.ELBELORArtikelVarianten.Mandant\r\n                           AND tSub1.Artikelnummer = dbo.ELBELORArtikelVarianten.Artikelnummer\r\n                           AND tSub1.AuspraegungID = dbo.ELBELORArtikelVarianten.AuspraegungID)";
			}
			if (!string.IsNullOrWhiteSpace(artikelnummerVon))
			{
				sql += " AND ELBELORArtikelVarianten.Artikelnummer >= @ArtikelnummerVon";
			}
			if (!string.IsNullOrWhiteSpace(artikelnummerBis))
			{
				sql += " AND ELBELORArtikelVarianten.Artikelnummer <= @ArtikelnummerBis";
			}
			return GenericDeviceDapper.Query<Produktionsstueckliste>(mandant.MainDevice, sql, new
			{
				Mandant = mandant.Id,
				ArtikelnummerVon = artikelnummerVon,
				ArtikelnummerBis = artikelnummerBis
			});
		}

		/// <summary>
		/// Returns the next free variant for the article and characteristic, one above the highest
		/// existing one, or 1 when none exists, since a missing maximum reads as 0.
		/// </summary>
		public static short GetNextFreeRessourcenVariante(Mandant mandant, string artikelnummer, int auspraegungID)
		{
			string sql = "select isnull(max(Variante),0) AS VarMax from ELBELORPpsRessourcenkopf where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";
			short num = GenericDeviceDapper.QuerySingleOrDefault<short>(mandant.MainDevice, sql, new
			{
				Mandant = mandant.Id,
				Artikelnummer = artikelnummer,
				AuspraegungID = auspraegungID
			});
			num = (short)(num + 1);
			// Zero can come only from a stored maximum of -1, which is then raised to 1.
			if (num == 0)
			{
				num = 1;
			}
			return num;
		}

		public static void DeleteRessourcenliste(Mandant mandant, string artikelnummer, int auspraegungID)
		{
			try
			{
				// Deletes every variant of the article and characteristic. The header goes first
				// and the positions second, as two separate statements.
				string sql = "delete from ELBELORPpsRessourcenkopf where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";
				string sql2 = "delete from ELBELORPpsRessourcenpositionen where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID";
				GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
				{
					Mandant = mandant.Id,
					Artikelnummer = artikelnummer,
					AuspraegungID = auspraegungID
				}, null);
				GenericDeviceDapper.Execute(mandant.MainDevice, sql2, new
				{
					Mandant = mandant.Id,
					Artikelnummer = artikelnummer,
					AuspraegungID = auspraegungID
				}, null);
			}
			catch (Exception exC)
			{
				throw exC;
			}
		}

		public static void ClearArtikelstueckliste(Mandant mandant, string artikelnummer)
		{
			try
			{
				// Resets the article's list type to 0 and removes its BOM rows. Either change
				// alone is enough to drop the article from GetProdStueckliste4Uebernahme.
				string sql = "update ELBELORArtikel set Stuecklistentyp = 0 where Mandant = @Mandant and Artikelnummer = @Artikelnummer";
				string sql2 = "delete from ELBELORArtikelStueckliste where Mandant = @Mandant and Stueckliste = @Artikelnummer";
				GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
				{
					Mandant = mandant.Id,
					Artikelnummer = artikelnummer
				}, null);
				GenericDeviceDapper.Execute(mandant.MainDevice, sql2, new
				{
					Mandant = mandant.Id,
					Artikelnummer = artikelnummer
				}, null);
			}
			catch (Exception exC)
			{
				throw exC;
			}
		}

		public static void InsertRessourcenkopf(Mandant mandant, string artikelnummer, int auspraegungID, short variante)
		{
			try
			{
				// Copies matchcode, descriptions and drawing number from the article row. If no
				// article row matches, nothing is inserted.
				string sql = "insert into ELBELORPpsRessourcenkopf(Mandant, Artikelnummer, Variante, AuspraegungId, Matchcode, Bezeichnung1, Bezeichnung2, Zeichnungsnummer) select Mandant, Artikelnummer, @Variante, @AuspraegungId, Matchcode, Bezeichnung1, Bezeichnung2, Zeichnungsnummer from ELBELORArtikel where Mandant = @Mandant and Artikelnummer = @Artikelnummer";
				GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
				{
					Mandant = mandant.Id,
					Artikelnummer = artikelnummer,
					AuspraegungID = auspraegungID,
					Variante = variante
				}, null);
			}
			catch (Exception exC)
			{
				throw exC;
			}
		}

		public static void InsertRessourcenposition(Mandant mandant, string artikelnummer, int auspraegungID, short variante)
		{
			try
			{
				// Inserts one position per BOM row. Sortierung becomes the position number, type
				// is fixed to 'MA' and Element becomes the resource number. The header
				// characteristic goes into AuspraegungIDKopf, while AuspraegungID comes from the
				// BOM row.
				string sql = "insert into ELBELORPpsRessourcenPositionen(Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position, RessourceTyp, RessourceNummer, AuspraegungID, Menge) select Mandant, Stueckliste, @Variante, @AuspraegungId, Sortierung, 'MA', Element, AuspraegungID, Menge from ELBELORArtikelStueckliste where Mandant = @Mandant and Stueckliste = @Artikelnummer";
				GenericDeviceDapper.Execute(mandant.MainDevice, sql, new
				{
					Mandant = mandant.Id,
					Artikelnummer = artikelnummer,
					AuspraegungID = auspraegungID,
					Variante = variante
				}, null);
			}
			catch (Exception exC)
			{
				throw exC;
			}
		}
	}
}
