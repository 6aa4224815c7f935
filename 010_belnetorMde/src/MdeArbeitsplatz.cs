/*
 * Reads workstation rows from abaMdeArbeitsplaetze for one Mandant through Dapper. It can return
 * either the full list or a single entry looked up by workstation name. Both queries read with
 * readuncommitted. Both add the condition Aktiv = -1 unless aktiv is false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Mde
{
    public class MdeArbeitsplatz
    {
        public Int16 Mandant { get; set; }
        public string Arbeitsplatz { get; set; }
        public string Matchcode { get; set; }
        public string DruckerEK { get; set; }
        public string DruckerVK { get; set; }
        public string DruckerLager { get; set; }
        public string DruckerPps { get; set; }
        public string DruckerKom { get; set; }
        public string EtikettKom { get; set; }
        public string DruckerMischpalette { get; set; }
        public string EtikettMischpalette { get; set; }
        public string DruckerVaterpalette { get; set; }
        public string EtikettVaterpalette { get; set; }

        public Boolean Aktiv { get; set; }
    }
    public static class MdeArbeitsplatzData
    {
        /// <summary>
        /// Returns every row of the Mandant. With aktiv false the Aktiv column is not checked at
        /// all, so active and inactive rows both come back.
        /// </summary>
        public static IEnumerable<MdeArbeitsplatz> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Boolean aktiv = true)
        {
            var sql = "select * from " +
                $"abaMdeArbeitsplaetze with (readuncommitted) where Mandant = @Mandant {(aktiv ? " and Aktiv = -1" : "")}";
            return conn.Query<MdeArbeitsplatz>(sql, new
            {
                Mandant = manId
            }, trans);
        }
        /// <summary>
        /// Returns the first matching row, or null when the name does not exist or when aktiv is
        /// true and the row's Aktiv is not -1.
        /// </summary>
        public static MdeArbeitsplatz Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string arbeitsplatz, Boolean aktiv = true)
        {
            var sql = "select * from " +
                $"abaMdeArbeitsplaetze with (readuncommitted) where Mandant = @Mandant and Arbeitsplatz = @arbeitsplatz {(aktiv ? " and Aktiv = -1" : "")}";
            return conn.QueryFirstOrDefault<MdeArbeitsplatz>(sql, new
            {
                Mandant = manId,
                Arbeitsplatz = arbeitsplatz
            }, trans);
        }
    }
}
