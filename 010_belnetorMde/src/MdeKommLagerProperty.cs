/*
 * Reads picking-warehouse settings rows from abaMdeKommLagerEinstellungen for one Mandant and maps
 * them by column name onto MdeKommLagerProperty through Dapper. One Get returns the active rows,
 * optionally narrowed to those marked for automatic processing; the other fetches given rows by
 * ID. Both read with readuncommitted and load all rows into memory before returning.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Mde
{

    public class MdeKommLagerProperty
	{
		public int Id { get; set; }
		public short Mandant { get; set; }
		public string Matchcode { get; set; }
		public short MengeberechnungModus { get; set; }
		public short LagerplatzZuordnungZiellager { get; set; }
		public bool? IstAutoProzess { get; set; }
		public int? LagerplatzIdZiel { get; set; }
		public string LagerkennungZiel { get; set; }
		public string KommissionierzoneZiel { get; set; }
		public string StandortZiel { get; set; }
		public string MdeBelegkennzeichen { get; set; }
		public string Lagerbewegungsart { get; set; }
		public short? ChargenMhdModus { get; set; }
		public bool? SollbelegeLoeschen { get; set; }
		public bool? StuecklistenAufloesen { get; set; }
		public bool? LagerbestandQuellagerPruefen { get; set; }
		public bool? LagerplaetzeInZielbelegZusammenfassen { get; set; }
		public bool? AuffuellenAufLagerbestandsgrenze { get; set; }
		public bool? MitVerkaufSollbelege { get; set; }
		public bool? MitPpsSollbelege { get; set; }
		public bool? MitKomSollbelege { get; set; }
		public string MdeQuellbelegarten { get; set; }
		public bool? MdeQuellbelegeFilternZiellager { get; set; }
		public short? MdeQuellbelegartenLieferterminZeitraumTage { get; set; }
		public short? FreigabeStatusZulaessigModusZiellager { get; set; }
		public bool? Aktiv { get; set; }
		public string EMail { get; set; }

		[SqlIgnoreProperty]
		public int ConnId { get; set; }
	}

    public static class MdeKommLagerPropertyData
    {
		const string _clause = "Mandant = @Mandant and ID in @Id";

		public static IEnumerable<MdeKommLagerProperty> Get(IDbConnection conn, IDbTransaction trans, short manId, bool autoJob)
		{
			// A row counts as active only when Aktiv is -1; null becomes 0 through isnull, so null
			// and 0 rows are both left out.
			var sql = @"select *
						from abaMdeKommLagerEinstellungen with (readuncommitted) 
						where Mandant = @Mandant and isnull(Aktiv, 0) = -1";

			// With autoJob true a row also needs IstAutoProzess = -1, so a row with Aktiv -1 but
			// IstAutoProzess null is dropped.
			if (autoJob)
				sql += " and isnull(IstAutoProzess, 0) = -1";

			return conn.Query<MdeKommLagerProperty>(sql, new { Mandant = manId }, trans, buffered: true);
		}

		public static IEnumerable<MdeKommLagerProperty> Get(IDbConnection conn, IDbTransaction trans, short manId, int[] id)
		{
			// Dapper expands the array into one parameter per element, e.g. {3, 7} gives ID in
			// (@Id1, @Id2); Aktiv is not checked here.
			return conn.Query<MdeKommLagerProperty>(@"select *
													from abaMdeKommLagerEinstellungen with (readuncommitted) 
													where Mandant = @Mandant and ID in @Id", new { Mandant = manId, Id = id }, trans, buffered: true);
		}
	}
}
