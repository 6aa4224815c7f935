using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Disposition
{
    public class BeschaffungRhythmusItem
    {
        public int ID { get; set; }

        public short Mandant { get; set; }

        public DateTime DatumVon { get; set; }

        public DateTime DatumBis { get; set; }

        public string ProduktGruppe { get; set; }

        public string Artikelnummer { get; set; }

        public int? AuspraegungID { get; set; }
    }

    public static class BeschaffungRhythmusData
    {
        public static Dictionary<string, List<BeschaffungRhythmusItem>> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = @"select * from abaDisBeschaffungRhythmus where Mandant = @manId";
            var result = conn.Query<BeschaffungRhythmusItem>(sql, new { manId }, transaction: trans, buffered: true);
            // Keyed by ProduktGruppe, with each list sorted by DatumVon so later lookups can walk
            // periods in order. Rows with a null ProduktGruppe have no key and are left out.
            var dict = result.Where(a => a.ProduktGruppe != null).GroupBy(a => a.ProduktGruppe)
                    .ToDictionary(a => a.Key,
                        a => a.OrderBy(x => x.DatumVon).ToList());
            return dict;
        }
    }

    /// <summary>
    /// Holds the date ranges for the next and the one after next procurement period of an article,
    /// variant and product group; all four are nullable, so either period may be absent.
    /// </summary>
    public class BeshaffungsRhythmusStammItem
    {
        public short Mandant { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungId { get; set; }

        public string Produktgruppe { get; set; }

        /// <summary>
        /// Beschaffungsrhythmus: Einzubeziehender Zeitraum Beginn Folgeperiode
        /// </summary>
        public DateTime? BeschaffungsRhythmusBeginnNext { get; set; }

        /// <summary>
        /// Beschaffungsrhythmus: Einzubeziehender Zeitraum Ende Folgeperiode
        /// </summary>
        public DateTime? BeschaffungsRhythmusEndeNext { get; set; }

        /// <summary>
        /// Beschaffungsrhythmus: Einzubeziehender Zeitraum Beginn Überfolgeperiode
        /// </summary>
        public DateTime? BeschaffungsRhythmusBeginnOvernext { get; set; }

        /// <summary>
        /// Beschaffungsrhythmus: Einzubeziehender Zeitraum Ende Überfolgeperiode
        /// </summary>
        public DateTime? BeschaffungsRhythmusEndeOvernext { get; set; }
    }
}
