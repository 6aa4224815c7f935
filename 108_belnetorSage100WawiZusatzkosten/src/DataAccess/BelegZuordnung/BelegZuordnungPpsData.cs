/*
 * Reads and writes rows of abaTmpZusatzkostenBelegZrdngPps, each tied to an ErfassungsID session
 * and a Mandant, and loads rows from ELBELORPpsFaBelege as candidates for such a session. The
 * insert, select, update and delete SQL is built once into static fields from a
 * BelegZuordnungPpsItem template and run through GenericDeviceDapper on the Mandant's MainDevice.
 * Save sends an item to Insert when its Id is 0 and to Update otherwise, and both reject an
 * ErfassungsId of 0. The two Fa loaders share GetSelectString, which echoes Mandant, ErfassungsID
 * and BetragNks back as constant columns, so the loaded items already carry the caller's session
 * and precision.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using Renlarex.Core.Data;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung
{
    public static class BelegZuordnungPpsData
    {
              /// <summary>
              /// Every statement in this class that writes targets this table; the Fa loaders only
              /// read the ELBELOR tables.
              /// </summary>
              private const string Table = "abaTmpZusatzkostenBelegZrdngPps";

              /// <summary>
              /// Single-row key shared by Get, Update and Delete.
              /// </summary>
              private const string Clause = "ID = @ID";
              /// <summary>
              /// Session filter; the Mandant value always comes from man.Id, so rows of the same
              /// session number under another Mandant are not matched.
              /// </summary>
              private const string ClauseSitzung = "ErfassungsID = @ErfassungsID" +
                                               " AND Mandant = @Mandant";

              #region Statements

              /// <summary>
              /// ID and Timestamp are left out so the database fills them; Insert reads the new ID
              /// back afterwards.
              /// </summary>
              private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(
                              entity: new BelegZuordnungPpsItem(),
                              tableName: Table,
                              ignoreProperties: "ID, Timestamp");

              private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(
                              entity: new BelegZuordnungPpsItem(),
                              tableName: Table,
                              clause: Clause);

              /// <summary>
              /// Same column list as SelectStatement, but filtered by session and Mandant instead
              /// of by ID.
              /// </summary>
              private static readonly string SelectSitzungStatement = SqlBuilder.GetSqlSelectString(
                              entity: new BelegZuordnungPpsItem(),
                              tableName: Table,
                              clause: ClauseSitzung);

              private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(
                              entity: new BelegZuordnungPpsItem(),
                              tableName: Table,
                              clause: Clause,
                              ignoreProperties: "ID, Timestamp");

              private static readonly string DeleteStatement = "DELETE FROM " + Table +
                                                           " WHERE " + Clause;

              #endregion

              /// <summary>
              /// Returns the type's default value when no row has that ID.
              /// </summary>
              public static BelegZuordnungPpsItem Get(Mandant man, Int32 id)
              {
                        return GenericDeviceDapper.QueryFirstOrDefault<BelegZuordnungPpsItem>(man.MainDevice, SelectStatement, new { ID = id });
              }

              public static IEnumerable<BelegZuordnungPpsItem> GetSitzungItems(Mandant man, Int32 sitzung)
              {
                        return GenericDeviceDapper.Query<BelegZuordnungPpsItem>(man.MainDevice, SelectSitzungStatement,
                                  new { ErfassungsID = sitzung, Mandant = man.Id });
              }

              public static void Insert(Mandant man, BelegZuordnungPpsItem item)
              {
                        // A session id of 0 is rejected before any SQL is sent, so no unassigned
                        // row is written.
                        if (item.ErfassungsId == 0)
                                  throw new ArgumentException(Resources.ErrSitzungIstLeer, nameof(item));

                        // SCOPE_IDENTITY in the same batch returns the identity created by this
                        // insert. It is written into item.Id, so a later Save on the same object
                        // updates instead of inserting a second row.
                        item.Id = GenericDeviceDapper.ExecuteScalar<Int32>(man.MainDevice, InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
              }

              public static void Delete(Mandant man, BelegZuordnungPpsItem item)
              {
                        // Only the item's Id is used to find the row.
                        Delete(man, item.Id);
              }

              public static void Delete(Mandant man, Int32 id)
              {
                        GenericDeviceDapper.Execute(man.MainDevice, DeleteStatement, new { ID = id });
              }

              public static void Update(Mandant man, BelegZuordnungPpsItem item)
              {
                        // Same session guard as Insert.
                        if (item.ErfassungsId == 0)
                                  throw new ArgumentException(Resources.ErrSitzungIstLeer, nameof(item));

                        // The affected-row count is discarded, so an Id that matches no row
                        // changes nothing and raises no error here.
                        GenericDeviceDapper.Execute(man.MainDevice, UpdateStatement, item);
              }

              public static void Save(Mandant man, IEnumerable<BelegZuordnungPpsItem> items)
              {
                        // Items are saved one call at a time in enumeration order. An exception
                        // stops the remaining items.
                        items.ForEach(item => Save(man, item));
              }

              public static void Save(Mandant man, BelegZuordnungPpsItem item)
              {
                        // Id 0 marks an item that has not been stored yet. Insert then sets Id, so
                        // calling Save twice on the same item inserts only once.
                        if (item.Id == 0)
                                  Insert(man, item);
                        else
                                  Update(man, item);
              }

              public static bool HatSitzungItems(Mandant man, Int32 sitzung)
              {
                        // TOP (1) is enough because only existence is tested. READUNCOMMITTED also
                        // counts rows that other transactions have not committed yet.
                        String statement = "SELECT TOP (1) ID FROM " +
                                           Table + " WITH(Readuncommitted)" +
                                           " WHERE " + ClauseSitzung;

                        return GenericDeviceDapper.Exists(man.MainDevice, statement, new { ErfassungsID = sitzung, Mandant = man.Id });
              }

              public static void DeleteBelegZuordnungPps(Mandant man, Int32 erfassungsId)
              {
                        // Same filter as ClauseSitzung: the whole session of this Mandant is
                        // removed.
                        String c = "Mandant=@Mandant AND " +
                                   "ErfassungsID=@ErfassungsID";

                        String statement = "DELETE FROM " + Table + " WHERE " + c;

                        GenericDeviceDapper.Execute(man.MainDevice, statement, new { Mandant = man.Id, erfassungsId });
              }

              public static void DeleteEmptyBelegZuordnungPps(Mandant man, Int32 erfassungsId)
              {
                        // Removes session rows that have no Kostenart, or whose booked and new
                        // amounts are both 0 or NULL. Examples: BetragGebucht NULL and BetragNeu 5
                        // is kept; both NULL is deleted; Kostenart NULL with BetragNeu 5 is
                        // deleted anyway.
                        String c = "Mandant=@Mandant AND " +
                                   "ErfassungsID=@ErfassungsID AND " +
                                   "(" +
                                   "  (Kostenart IS NULL) " +
                                   " OR " +
                                   "(" +
                                   " (ISNULL(BetragGebucht, 0) = 0) AND " +
                                   "(ISNULL(BetragNeu, 0) = 0)" +
                                   " )" +
                                   ")";

                        String statement = "DELETE FROM " + Table + " WHERE " + c;

                        GenericDeviceDapper.Execute(man.MainDevice, statement, new { Mandant = man.Id, erfassungsId });
              }

              #region ChargenReko

              /// <summary>
              /// BelegeZuordnenFaktura.BelegeLaden
              /// </summary>
              internal static IEnumerable<BelegZuordnungPpsItem> GetSelectedFaBelege(
                        Mandant man,
                        Int32 erfassungsId,
                        Int32? belIdVon,
                        Int32? belIdBis,
                        String artikelnummer,
                        Int32? auspraegungId,
                        Boolean? nichtBeendet)
              {
                        // The home currency's decimal places go out as the BetragNks column, so
                        // each loaded item carries the rounding precision.
                        Int16 nachkommastellen = man.WaehrungsManager.GetEigenwaehrung().Nachkommastellen;

                        // Each optional filter below is appended only when its argument is set.
                        // Parameters for filters that are not used are still sent, but the SQL
                        // does not reference them.
                        String whereFab = "ELBELORPpsFaBelege.Mandant=@Mandant";

                        if (belIdVon.HasValue)
                                  whereFab += " AND ELBELORPpsFaBelege.BelID>=@BelIDVon";

                        if (belIdBis.HasValue)
                                  whereFab += " AND ELBELORPpsFaBelege.BelID<=@BelIDBis";

                        // An empty article number is treated like null, so the article filter is
                        // skipped.
                        if (!String.IsNullOrEmpty(artikelnummer))
                                  whereFab += " AND ELBELORPpsFaBelege.Artikelnummer=@Artikelnummer";

                        if (auspraegungId.HasValue)
                                  whereFab += " AND ELBELORPpsFaBelege.AuspraegungID=@AuspraegungID";

                        // The CASE maps IstBeendet 0 to -1 and any other value to 0. A row matches
                        // only when the converted nichtBeendet parameter carries the same one of
                        // these two values.
                        if (nichtBeendet.HasValue)
                                  whereFab += " AND (CASE ELBELORPpsFaBelege.IstBeendet WHEN 0 THEN -1 ELSE 0 END) = @NichtBeendet";

                        String statement = GetSelectString();

                        // GetSelectString ends after its joins with no WHERE, so the Mandant and
                        // optional filters are appended here.
                        statement += " WHERE " + whereFab;

                        // ErfassungsID and BetragNks are not filters; GetSelectString selects them
                        // as constant columns in every row.
                        var param = new
                        {
                                  Mandant = man.Id,
                                  erfassungsId,
                                  BetragNks = nachkommastellen,
                                  belIdVon,
                                  belIdBis,
                                  artikelnummer,
                                  auspraegungId,
                                  nichtBeendet = nichtBeendet.ToDBBoolean()
                        };

                        return GenericDeviceDapper.Query<BelegZuordnungPpsItem>(man.MainDevice, statement, param);
              }

              /// <summary>
              /// BelegeZuordnenFaktura.BelegeLaden
              /// </summary>
              internal static IEnumerable<BelegZuordnungPpsItem> GetSitzungFaBelege(
                        Mandant man,
                        Int32 erfassungsId,
                        IList<Int32> belIdList)
              {
                        // Same precision value as in GetSelectedFaBelege, echoed into every row.
                        Int16 nachkommastellen = man.WaehrungsManager.GetEigenwaehrung().Nachkommastellen;

                        String whereFab = "ELBELORPpsFaBelege.Mandant=@Mandant";
                        // Dapper expands a list parameter after IN (no parentheses) into one per element. An
                        // empty list gives an IN clause that matches no row.
                        whereFab += " AND ELBELORPpsFaBelege.BelID IN @BelIdList";

                        String statement = GetSelectString();

                        statement += " WHERE " + whereFab;

                        var param = new
                        {
                                  Mandant = man.Id,
                                  erfassungsId,
                                  BetragNks = nachkommastellen,
                                  belIdList
                        };

                        // Only rows of this Mandant whose BelID is in belIdList are returned; the
                        // result holds no rows for IDs that are absent from ELBELORPpsFaBelege.
                        return GenericDeviceDapper.Query<BelegZuordnungPpsItem>(man.MainDevice, statement, param);
              }

              #region Statements

              /// <summary>
              /// Select-Statement erzeugen.
              /// </summary>
              private static String GetSelectString()
              {
                        // The first three columns come from parameters, so every caller must
                        // supply @Mandant, @ErfassungsID and @BetragNks. Zusatztext is cast to
                        // varchar(250), which cuts longer text. VariantenText is NULL when the
                        // article has no Variante, 'Grundartikel' when AuspraegungID is 0, and
                        // otherwise the joined display text, which is NULL when no text row
                        // matches.
                        String statement = "SELECT " +
                                           "@Mandant AS Mandant" +
                                           ", @ErfassungsID AS ErfassungsID" +
                                           ", @BetragNks AS BetragNks " +
                                           ", ELBELORPpsFaBelege.BelID" +
                                           ", ELBELORPpsFaBelege.Projekt" +
                                           ", ELBELORPpsFaBelege.Artikelnummer" +
                                           ", ELBELORPpsFaBelege.AuspraegungID " +
                                           ", ELBELORPpsFaBelege.Variante " +
                                           ", CAST(ELBELORPpsFaBelege.Zusatztext AS varchar(250)) AS Zusatztext " +
                                           ", ELBELORPpsFaBelege.Matchcode" +
                                           ", ELBELORPpsFaBelege.Bezeichnung1" +
                                           ", ELBELORPpsFaBelege.Bezeichnung2 " +
                                           ", CASE WHEN a.Variante IS NULL THEN NULL " +
                                           "ELSE (CASE WHEN ELBELORPpsFaBelege.AuspraegungID = 0 " +
                                           "THEN 'Grundartikel' ELSE ELBELORVariantenAnzeigeTexte.AuspraegungText END) END AS VariantenText " +
                                           ", ELBELORPpsFaBelege.Verursachertyp" +
                                           ", ELBELORBedarfverursachertypen.Bezeichnung AS Verursacher " +
                                           ", ELBELORPpsFaBelege.IstBeendet AS FaIstBeendet";

                        // The INNER JOIN drops documents with no ELBELORArtikel row of the same
                        // Mandant and article number. The two LEFT JOINs keep rows that have no
                        // variant text or no Verursacher type, and the Verursacher type join is
                        // not keyed by Mandant.
                        statement += " FROM ELBELORPpsFaBelege " + " WITH(ReadUncommitted) " +
                                 " INNER JOIN ELBELORArtikel a " + " WITH(ReadUncommitted) " +
                                 " ON a.Artikelnummer = ELBELORPpsFaBelege.Artikelnummer" +
                                 " AND a.Mandant = ELBELORPpsFaBelege.Mandant" +
                                 " LEFT JOIN ELBELORVariantenAnzeigeTexte" +
                                 " ON ELBELORVariantenAnzeigeTexte.Mandant = ELBELORPpsFaBelege.Mandant" +
                                 " AND ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORPpsFaBelege.AuspraegungID" +
                                 " LEFT OUTER JOIN ELBELORBedarfverursachertypen WITH(READUNCOMMITTED)" +
                                 " ON ELBELORBedarfverursachertypen.VerursacherTyp = ELBELORPpsFaBelege.Verursachertyp";

                        return statement;
              }

              #endregion

              #endregion
    }
}
