/*
 * Reads and writes the load carriers of pallets. GetStammSaveString and GetTrackingInsertString
 * build, through SqlBuilder, the statements for a palette's carrier rows and their tracking
 * copies. GetStamm4Artikel and SetArtikelSpecificProperties read carrier settings from the article
 * assignment table. SetLadungstraeger uses GetStamm4Artikel to rebuild a palette's carrier list
 * from its positions and then recalculates the palette. The remaining readers load carrier rows
 * for a palette, a sales or purchase document position, a production feedback, an inventory count
 * position, a tracking entry or a print job, each into a new LadungstraegerCollection.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    public static class PaletteLadungstraegerData
    {
        /// <summary>
        /// Builds the save statement for one carrier row of a palette, keyed by client, NVE,
        /// document year, carrier and type. "Aktiv" goes in the argument slot where
        /// PalettePosSeriennummerData passes its read-only properties.
        /// </summary>
        internal static string GetStammSaveString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlSaveString<LadungstraegerItem>(connection, transaction, "abaPalettenLadungstraeger", 
                "Mandant=@Mandant and Versandeinheit=@Versandeinheit and BelegJahr=@BelegJahr and Ladungstraeger=@Ladungstraeger and Typ=@Typ", 
                "Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart", 
                "Aktiv");
        }

        /// <summary>
        /// Rows inserted here carry a TrackingID and are the ones GetTracking reads back.
        /// </summary>
        internal static string GetTrackingInsertString(IDbConnection connection, IDbTransaction transaction = null)
        {
            return SqlBuilder.GetSqlInsertString<LadungstraegerItem>(connection, transaction, "abaTrackingPalettenLadungstraeger", "TrackingID,Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart");
        }

        public static void SetArtikelSpecificProperties( IDbConnection connection,  IDbTransaction transaction, short manId, string artikelnummer, int auspraegungId, LadungstraegerItem ladungstraeger)
        {
            var sql = @"select AnzahlFaktor, Berechnungsart from abaArtikelLadungstraeger with (readuncommitted) where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Ladungstraeger = @Ladungstraeger and Typ = @Typ";
            var param = new {Mandant = manId, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, ladungstraeger.Ladungstraeger, ladungstraeger.Typ};
            var reader = connection.ExecuteReader(sql, param, transaction);
            try
            {
                // Only the first matching row is read, and no row leaves the item as it was. A
                // NULL factor becomes 1.
                if (reader.Read())
                {
                    ladungstraeger.AnzahlFaktor = !reader.IsDBNull(0) ? reader.GetInt32(0) : 1;
                    // The calculation type is taken from the article only for layer separators.
                    if (ladungstraeger.Typ == Ladungstraegertyp.Lagentrenner)
                        ladungstraeger.Berechnungsart = (LadungstraegerBerechnungsart)reader["Berechnungsart"];
                }
            }
            finally
            {
                // Disposed in finally, so the reader is closed even when a cast above throws,
                // freeing the connection for the transaction's next command.
                reader?.Dispose();
            }
        }

        public static LadungstraegerCollection GetStamm4Artikel( IDbConnection connection,  IDbTransaction transaction, short manId, string artikel, int auspraegungId)
        {
            // Only carriers whose master row is active are returned; a NULL Aktiv counts as
            // inactive through ISNULL.
            var sql = @"select l.*, al.AnzahlFaktor, al.Berechnungsart from abaLadungstraeger l with (readuncommitted) 
                          inner join abaArtikelLadungstraeger al with (readuncommitted) 
                             on l.Mandant = al.Mandant 
                             and l.Ladungstraeger = al.Ladungstraeger 
                             and l.Typ = al.Typ 
                          where ISNULL(l.Aktiv, 0) != 0 and l.Mandant = @Mandant and al.Artikelnummer = @Artikelnummer and al.AuspraegungId = @AuspraegungId";
            var param = new {Mandant = manId, Artikelnummer = artikel, AuspraegungId = auspraegungId };
            var result = new LadungstraegerCollection();
            result.AddRange(connection.Query<LadungstraegerItem>(sql, param, transaction));
            // Carriers of type Ladungstraeger always count per palette, whatever the article
            // assignment stores. Other types keep the article's calculation type.
            foreach (var item in result.Where(c => c.Typ == Ladungstraegertyp.Ladungstraeger))            
                item.Berechnungsart = LadungstraegerBerechnungsart.AnzahlProPalette;            
            return result;
        }

        public static void SetLadungstraeger( IDbConnection connection,  IDbTransaction transaction, short manId, PaletteItem palette)
        {
            // Cleared first, so the list is rebuilt from the article master data and earlier
            // carriers do not pile up.
            palette.LadungstraegerCol.Clear();
            foreach (var posItem in palette.Positionen)
            {                
                var ladungstraegerList = GetStamm4Artikel(connection, transaction, manId, posItem.Artikelnummer, posItem.AuspraegungID.GetValueOrDefault());
                // Falls back to the assignments stored for variant 0 when the position's variant
                // has none. For a position without a variant, both queries are the same.
                if (ladungstraegerList.Count == 0)                
                    ladungstraegerList = GetStamm4Artikel(connection, transaction, manId, posItem.Artikelnummer, 0);                
                foreach (var ltItem in ladungstraegerList)
                    palette.SetLadungstraeger(ltItem);               
            }
            // Recalculated once, after the carriers of all positions are in place.
            palette.Calculate(false);
        }
        
        public static LadungstraegerCollection GetPalettenStamm( IDbConnection connection,  IDbTransaction transaction, short manId, long versandeinheit, short belegJahr)        
        {
            // Returns every carrier row of one palette, which are the rows the save statement
            // above writes.
            const string elSql = "select * from abaPalettenLadungstraeger with (readuncommitted) where Mandant = @Mandant and Versandeinheit = @Versandeinheit and BelegJahr = @BelegJahr";
            var parameter = new {Mandant = manId, Versandeinheit = versandeinheit, BelegJahr = belegJahr};
            var result = new LadungstraegerCollection();
            result.AddRange(connection.Query<LadungstraegerItem>(elSql, parameter, transaction));
            return result;
        }

        public static LadungstraegerCollection GetAbf(IDbConnection connection, IDbTransaction transaction, short manId, int belId, int belPosId, bool vk)
        {
            const string vkSql = "select * from abaVKPalettenLadungstraeger with (readuncommitted) where Mandant=@manId and BelId=@belId and BelPosId = @belPosId";
            const string ekSql = "select * from abaEKPalettenLadungstraeger with (readuncommitted) where Mandant=@manId and BelId=@belId and BelPosId = @belPosId";
            // vk picks the sales table, otherwise the purchase table; both are read by document
            // and position.
            var sqlString = vk ? vkSql : ekSql;
            var parameter = new {manId, belId, belPosId};
            var result = new LadungstraegerCollection();
            result.AddRange(connection.Query<LadungstraegerItem>(sqlString, parameter, transaction));
            return result;
        }

        public static LadungstraegerCollection GetPpsRueckmeldung(IDbConnection connection, IDbTransaction transaction, short manId, int rueckmeldungId)
        {               
            const string ppsSql = "select * from abaPpsPalettenLadungstraeger with (readuncommitted) where Mandant=@Mandant and RueckmeldungID=@RueckmeldungID";
            var parameter = new {Mandant = manId, RueckmeldungID = rueckmeldungId};
            var result = new LadungstraegerCollection();
            result.AddRange(connection.Query<LadungstraegerItem>(ppsSql, parameter, transaction));
            return result;
        }

        public static LadungstraegerCollection GetInventur(IDbConnection connection, IDbTransaction transaction, short manId, int zaehllisteID, int position)
        {
            const string sqString = "select * from abaIVPalettenLadungstraeger with (readuncommitted) where Mandant=@Mandant and ZaehllisteID=@ZaehllisteID and Position=@Position";
            var parameter = new {Mandant = manId, ZaehllisteID = zaehllisteID, Position = position};
            var result = new LadungstraegerCollection();
            result.AddRange(connection.Query<LadungstraegerItem>(sqString, parameter, transaction));
            return result;
        }

        public static LadungstraegerCollection GetTracking(IDbConnection connection, IDbTransaction transaction, short manId, int trackingId)
        {
            const string sqlString = "select * from abaTrackingPalettenLadungstraeger with (readuncommitted) where Mandant=@Mandant and TrackingId=@TrackingId";
            var parameter = new {Mandant = manId, TrackingId = trackingId};
            var result = new LadungstraegerCollection();            
            result.AddRange(connection.Query<LadungstraegerItem>(sqlString, parameter, transaction));
            return result;
        }

        /// <summary>
        /// Like the readers above, this reads with readuncommitted inside the given transaction and
        /// returns an empty collection when no row matches.
        /// </summary>
        public static LadungstraegerCollection GetPrint(IDbConnection connection, IDbTransaction transaction, short manId, int druckJobId)
        {
            const string sqlString = "select * from abaDruckPalettenLadungstraeger with (readuncommitted) where Mandant=@Mandant and DruckJobId=@DruckJobId";
            var parameter = new {Mandant = manId, DruckJobId = druckJobId};
            var result = new LadungstraegerCollection();
            result.AddRange(connection.Query<LadungstraegerItem>(sqlString, parameter, transaction));
            return result;
        }
    }
}
