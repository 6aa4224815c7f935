/*
 * Static database helpers for inventory count lists: they read the lock status and the next
 * position number, create article and empty-place position rows, and look up headers and positions
 * through the Renlarex entity layer or plain SQL. A new row takes the next number above the
 * highest one in both the live and history position tables. It then registers a correction entry
 * under that number with the Inventur engine object. Finally it copies place dimensions, the
 * list's lock status and, for articles, master data, stock and purchase prices before saving.
 * InventurManager calls these methods and caches what they return; the remaining methods run
 * update or delete statements per client.
 */
#region

using System.Collections.Generic;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.QueryContainers.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

#endregion

namespace belnetor.Sage100.Integration.Lager {
    public class InventurProvider
    {
        /// <summary>
        /// Row shape for the distinct article/variant query in LagerplatzHinzufuegen; the selected
        /// column names map onto these properties.
        /// </summary>
        private class ArtikelKey
        {
            public string Artikelnummer { get; set; }
            public int AuspraegungId { get; set; }
        }

        /// <summary>
        /// Highest Sperrstatus among all positions of the list, read without waiting on locks; new
        /// positions copy it so they carry the same lock status as the rest of the list.
        /// </summary>
        private static short GetSperrStatus(Mandant man,
            int zaehllisteId)
        {
            const string sql =
                @"select MAX(Sperrstatus) Sperrstatus FROM KHKIVBelegePositionen with (readuncommitted) where Mandant = @mandant and ZaehllisteID = @zaehllisteId";

            return
                man.MainDevice.ExecuteScalar<short>(sql,
                    new {mandant = man.Id, zaehllisteId = zaehllisteId});
        }

        /// <summary>
        /// Highest position number of the list across live and history rows, so a number that
        /// exists only in history is not reused. Example: a live maximum of 40 and a history
        /// maximum of 55 give 55, which callers pre-increment to 56.
        /// </summary>
        public static int GetMaxPosition(Mandant man, int zaehllisteId)
        {
            const string sql =
                "select max(maxPos) MaxPos from" +
                " ( select max(Position) as MaxPos from KHKIVBelegePositionen with (readuncommitted) where Mandant = @mandant and ZaehllisteID = @zaehllisteId" +
                " " +
                " union" +
                " select max(Position) as MaxPos from KHKIVBelegePositionenHistorie with (readuncommitted) where Mandant = @mandant and ZaehllisteID = @zaehllisteId) v";
            return
                man.MainDevice.ExecuteScalar<int>(sql, new {mandant = man.Id, zaehllisteId = zaehllisteId});
        }

        /// <summary>
        /// Creates and saves a placeholder row with article number EMPTY for a place, with zero
        /// stock and prices and no batch or serial duty; it does not check whether such a row
        /// already exists.
        /// </summary>
        public static void LagerplatzLeerHinzufuegen(Mandant man, Renlarex.OfficeLine.Wawi.LagerEngine.Inventur inventur, int zaehllisteId,
            short inventurmethode, int platzId, string beschreibung,
            bool editFlag)
        {
            var pos = GetMaxPosition(man, zaehllisteId);
            var platz = man.MainDevice.Entities.Lagerplaetze.GetItem(platzId, man.Id, true);
            // pos is incremented before use, so the row and the correction entry both get the new
            // number.
            var ivPos = man.MainDevice.Entities.IVBelegePositionen.Create(man.Id, zaehllisteId, ++pos);
            inventur.KorrekturenInsert(pos, 5, beschreibung, zaehllisteId);

            ivPos.Artikelnummer = "EMPTY";
            ivPos.Matchcode = "Leerer Lagerplatz";
            ivPos.AuspraegungID = 0;
            ivPos.Lagerkennung = platz.Lagerkennung;
            ivPos.Dimension1 = platz.Dimension1;
            ivPos.Dimension2 = platz.Dimension2;
            ivPos.Dimension3 = platz.Dimension3;
            ivPos.InventurmethodePos = inventurmethode;
            ivPos.Buchbestand = 0;
            ivPos.LetzterEK = 0;
            ivPos.MittlererEK = 0;
            ivPos.KalkulatorischerEK = 0;
            ivPos.PlatzID = platzId;
            ivPos.Bewertungssatz = 0;
            ivPos.Chargenpflichtig = false;
            ivPos.Seriennrpflichtig = false;
            ivPos.Sperrstatus = GetSperrStatus(man, zaehllisteId);
            ivPos.EditFlag = editFlag;
            ivPos.Save((EntitySaveOptions) 4);
        }

        /// <summary>
        /// Collects every distinct article/variant that has a non-EMPTY position at this place in
        /// any count list of the client, not only zaehllisteId, and adds each to the given list.
        /// ArtikelHinzufuegen skips those the list already holds, so repeated calls add nothing
        /// twice.
        /// </summary>
        public static void LagerplatzHinzufuegen(Mandant man, Renlarex.OfficeLine.Wawi.LagerEngine.Inventur inventur, int zaehllisteId,
           short inventurmethode, int platzId, string beschreibung,
           bool editFlag)
        {
            const string sql =
                "select distinct Artikelnummer, AuspraegungId from KHKIVBelegePositionen with (readuncommitted) where Mandant = @Mandant and PlatzId = @PlatzId and Artikelnummer <> 'EMPTY'";
            var result = man.MainDevice.Query<ArtikelKey>(sql, new { Mandant = man.Id, PlatzId = platzId });
            foreach (var item in result)
            {
                ArtikelHinzufuegen(man, inventur, zaehllisteId,
                inventurmethode, platzId,
                item.Artikelnummer, item.AuspraegungId, "", beschreibung, editFlag);
            }
        }

        /// <summary>
        /// Creates, saves and registers one article position, or does nothing when the list already
        /// has a row for the same article, variant and place.
        /// </summary>
        public static void ArtikelHinzufuegen(Mandant man, Renlarex.OfficeLine.Wawi.LagerEngine.Inventur inventur, int zaehllisteId,
            short inventurmethode, int platzId, string artikel,
            int auspraegungId, string eanNummer, string beschreibung, bool editFlag)
        {
            const string sqlCheckPosItem =
                @"select 1 from KHKIVBelegePositionen with (readuncommitted) where Mandant = @Mandant and ZaehllisteID = @zaehllisteId and Artikelnummer = @artikel" +
                " and AuspraegungID = @auspraegungId and PlatzID = @platzId";

            var check = man.MainDevice.Exists(sqlCheckPosItem,
                new {Mandant = man.Id, zaehllisteId, artikel, auspraegungId, platzId});
            if (check) return;

            var pos = GetMaxPosition(man, zaehllisteId);
            var item = man.MainDevice.Entities.Artikel.GetItem(artikel, man.Id, true);
            var avItem = man.MainDevice.Entities.ArtikelVarianten.GetItem(artikel, man.Id,
                auspraegungId, true);
            var platz = man.MainDevice.Entities.Lagerplaetze.GetItem(platzId, man.Id, true);
            var ivPos = man.MainDevice.Entities.IVBelegePositionen.Create(man.Id, zaehllisteId, ++pos);
            inventur.KorrekturenInsert(pos, 5, beschreibung, zaehllisteId);
            ivPos.Artikelnummer = artikel;
            ivPos.AuspraegungID = auspraegungId;
            ivPos.Lagerkennung = platz.Lagerkennung;
            ivPos.Dimension1 = platz.Dimension1;
            ivPos.Dimension2 = platz.Dimension2;
            ivPos.Dimension3 = platz.Dimension3;
            ivPos.InventurmethodePos = inventurmethode;
            ivPos.Artikelgruppe = item.Artikelgruppe;
            ivPos.Hauptartikelgruppe = item.Hauptartikelgruppe;
            ivPos.Vaterartikelgruppe = item.Vaterartikelgruppe;
            // Book stock is the stock of this article/variant at this place at the moment the row
            // is created.
            ivPos.Buchbestand = LagerbestandData.GetLagerBestand(man, artikel, auspraegungId, platzId);
            ivPos.Matchcode = item.Matchcode;
            ivPos.Lagermengeneinheit = item.Lagermengeneinheit;
            ivPos.LetzterEK = avItem.LetzterEK;
            ivPos.MittlererEK = avItem.MittlererEK;
            ivPos.KalkulatorischerEK = avItem.KalkulatorischerEK;
            ivPos.PlatzID = platzId;
            ivPos.Bewertungssatz = 0;
            ivPos.Chargenpflichtig = item.ChargenpflichtValue == 3;
            ivPos.Seriennrpflichtig = item.NachweispflichtValue == 3;
            ivPos.EANNummer = eanNummer;
            ivPos.Sperrstatus = GetSperrStatus(man, zaehllisteId);
            ivPos.Entnahmeverfahren = item.Entnahmeverfahren;
            ivPos.EditFlag = editFlag;
            // The row is saved first; the engine calls below refer to it by list and by the same
            // position number.
            ivPos.Save((EntitySaveOptions) 4);

            // An Entnahmeverfahren copied from the article triggers an access-code entry, and a
            // batch or serial duty triggers the duty entry; one row can trigger both.
            if (!string.IsNullOrEmpty(ivPos.Entnahmeverfahren))
                inventur.InsertZugangskennung(artikel, auspraegungId, platzId, zaehllisteId, pos);
            if (ivPos.Chargenpflichtig || ivPos.Seriennrpflichtig)
                inventur.InsertEntnahmeverfahrenNachweispflicht(artikel, auspraegungId, platzId, zaehllisteId, pos);
        }

        /// <summary>
        /// Replaces NULL purchase prices with 0 for the client, in the article variants table and
        /// in the position table, in six separate statements; ArtikelHinzufuegen copies these three
        /// prices from the variant into new positions.
        /// </summary>
        public static void KorrokturArtikelEkPreise(Mandant man)
        {
            const string sql = "UPDATE ELBELORArtikelVarianten SET KalkulatorischerEK = 0" +
                               " WHERE (Mandant = @manId) AND (KalkulatorischerEK IS NULL)";
            man.MainDevice.Execute(sql,
                new {manId = man.Id});
            const string sql3 = "UPDATE ELBELORArtikelVarianten SET LetzterEK = 0" +
                                " WHERE (Mandant = @manId) AND (LetzterEK IS NULL)";
            man.MainDevice.Execute(sql3,
                new {manId = man.Id});
            const string sql2 = "UPDATE ELBELORArtikelVarianten SET MittlererEK = 0" +
                                " WHERE (Mandant = @manId) AND (MittlererEK IS NULL)";
            man.MainDevice.Execute(sql2,
                new {manId = man.Id});

            const string sql4 = "UPDATE KHKIVBelegePositionen SET KalkulatorischerEK = 0" +
                                " WHERE (Mandant = @manId) AND (KalkulatorischerEK IS NULL)";
            man.MainDevice.Execute(sql4,
                new {manId = man.Id});
            const string sql5 = "UPDATE KHKIVBelegePositionen SET LetzterEK = 0" +
                                " WHERE (Mandant = @manId) AND (LetzterEK IS NULL)";
            man.MainDevice.Execute(sql5,
                new {manId = man.Id});
            const string sql6 = "UPDATE KHKIVBelegePositionen SET MittlererEK = 0" +
                                " WHERE (Mandant = @manId) AND (MittlererEK IS NULL)";
            man.MainDevice.Execute(sql6,
                new {manId = man.Id});
        }

        /// <summary>
        /// True when the same article, variant and place is on another count list of the client
        /// whose header is not booked; a NULL IstVerbucht counts as not booked.
        /// </summary>
        public static bool InventurPosInOtherInventurExists(Mandant man, int zaehllisteId, string artikel,
            int auspraegungId, int platzId)
        {
            var sql =
                @"select 1 from KHKIVBelegePositionen ivp"
                + @" inner join KHKIVBelege iv on iv.Mandant = ivp.Mandant and iv.ZaehllisteID = ivp.ZaehllisteID"
                + @" where isnull(iv.IstVerbucht, 0) = 0"
                + @" and ivp.Mandant = @manId"
                + @" and ivp.ZaehllisteID != @zaehllisteId "
                + @" and ivp.Artikelnummer = @artikel"
                + @" and ivp.AuspraegungID = @auspraegungId and ivp.PlatzID = @platzId";

            return man.MainDevice.Exists(sql,
                new {manId = man.Id, zaehllisteId, artikel, auspraegungId, platzId});
        }

        /// <summary>
        /// The year comes from DateFunctions.ManJahr, not from a parameter, so only headers of that
        /// year are found.
        /// </summary>
        public static IVBelegeItem GetBeleg(Mandant man, int zaehllisteId)
        {
            return man.MainDevice.Entities.IVBelege.GetItem(DateFunctions.ManJahr, man.Id, zaehllisteId);
        }

        /// <summary>
        /// All positions of one list at one place, fetched from the database on each call.
        /// </summary>
        public static IVBelegePositionenSet GetBelegPositionen(Mandant man, int zaehllisteId, int platzId)
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Mandant", man.Id);
            clause.AddClauseParameter("ZaehllisteID", zaehllisteId);
            clause.AddClauseParameter("PlatzID", platzId);
            return man.MainDevice.Entities.IVBelegePositionen.GetList(clause);
        }

        /// <summary>
        /// Direct lookup by client, list and position number.
        /// </summary>
        public static IVBelegePositionenItem GetBelegPosition(Mandant man, int zaehllisteId, int position)
        {
            return man.MainDevice.Entities.IVBelegePositionen.GetItem(man.Id, zaehllisteId, position);
        }

        /// <summary>
        /// Lookup by the same fields that make up InventurManager's cache key: client, list,
        /// article, variant and place.
        /// </summary>
        public static IVBelegePositionenItem GetBelegPosition(Mandant man, int zaehllisteId,
            string artikelnummer, int auspraegungId, int platzId)
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Mandant", man.Id);
            clause.AddClauseParameter("ZaehllisteID", zaehllisteId);
            clause.AddClauseParameter("Artikelnummer", artikelnummer);
            clause.AddClauseParameter("AuspraegungID", auspraegungId);
            clause.AddClauseParameter("PlatzID", platzId);
            return man.MainDevice.Entities.IVBelegePositionen.GetItem(clause);
        }

        /// <summary>
        /// Finds positions on unbooked lists of the client that hold the given serial number for
        /// the article and variant, and returns them as InventurManager objects so that Execute
        /// saves changes made to them. Each key is first tried in the manager cache by position
        /// number. On a miss, the article-key overload loads the row and caches it without creating
        /// anything, and keys that still resolve to nothing are dropped.
        /// </summary>
        public static List<IVBelegePositionenItem> GetIVPositionenItemsWithSeriennummer(Mandant man, InventurManager inventurManager, string artikel, int auspraegungId, string serienNr)
        {
            var items = new List<IVBelegePositionenItem>();

            const string sqlPosKeys =
                @" SELECT tPosSn.ZaehllisteId, tPosSn.Position, tPosSn.Seriennummer, tPos.PlatzId" +
                @" FROM KHKIVBelegePositionenSerienNr tPosSn " +
                @" WITH (READUNCOMMITTED) " +
                @" INNER JOIN KHKIVBelegePositionen tPos " +
                @" WITH (READUNCOMMITTED) " +
                @"   ON tPos.Mandant = tPosSn.Mandant AND tPos.ZaehllisteID = tPosSn.ZaehllisteID AND tPos.Position = tPosSn.Position " +
                @" INNER JOIN KHKIVBelege tBel " +
                @" WITH (READUNCOMMITTED) " +
                @"   ON tBel.Mandant = tPos.Mandant AND tBel.ZaehllisteID = tPos.ZaehllisteID " +
                @"  WHERE tPos.Mandant = @Mandant AND tPos.Artikelnummer = @artikel" +
                " AND tPos.AuspraegungID = @auspraegungId " +
                @"  AND tPosSn.Seriennummer = @serienNr AND tBel.IstVerbucht = 0";

            // The query joins serial rows to their position to get the place id, and to the header
            // to keep only lists with IstVerbucht = 0; rows from several lists can come back.
            var posKeys = man.MainDevice.Query<IVBelPosSerienNrKeyReference>(sqlPosKeys, new { Mandant = man.Id, artikel, auspraegungId, serienNr });

            foreach (var posKey in posKeys)
            {
                var ivPos = inventurManager.GetPosition(man, posKey.ZaehllisteId, posKey.Position);

                if (ivPos == null)
                    ivPos = inventurManager.GetPosition(man, posKey.ZaehllisteId, artikel, auspraegungId,
                        posKey.PlatzId);

                if (ivPos != null)
                    items.Add(ivPos);
            }

            return items;
        }

        /// <summary>
        /// Sets IstGesperrtInventur to -1 for each place id, one statement per id, with no
        /// transaction started here; an empty array does nothing.
        /// </summary>
        public static void SperrLaegeplaetze(Mandant man, int[] plaetze)
        {
            const string sql =
                "update ELBELORLagerplaetze set IstGesperrtInventur = -1 where Mandant = @mandant and PlatzId = @platzId ";
            foreach (var p in plaetze)
            {
                man.MainDevice.Execute(sql, new { mandant = man.Id, platzId = p });
            }
        }

        /// <summary>
        /// Deletes the serial row for this client, list, position and serial number; when none
        /// matches, nothing changes.
        /// </summary>
        public static void SeriennummerDelete(Mandant man, int zaehllisteId,
            int position, string seriennummer)
        {
            const string sql =
                "delete from KHKIVBelegePositionenSerienNr where Mandant = @Mandant and ZaehllisteId = @zaehllisteId and Position = @position and Seriennummer = @seriennummer";
            man.MainDevice.Execute(sql,
                new { Mandant = man.Id, zaehllisteId = zaehllisteId, position = position, seriennummer = seriennummer });
        }
    }
}
