/*
 * Reads and writes MDE documents (Belege): a header row, its positions and their nested child
 * rows, spread over several tables that share the key Mandant, SessionID, MachineID and MdeBelID.
 * Writing flattens the object tree into one list per table and inserts those lists in a fixed
 * order; Save replaces a stored document by deleting it and inserting it again. Insert can also
 * lock, release or finish the referenced target document (Sollbeleg) in the same transaction. The
 * writing methods that get a null transaction open their own and commit it. The header list
 * queries build SQL for SQL Server or SQLite, rewriting syntax that SQLite lacks.
 */
using belnetor.Extensions.Data;
using Dapper;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Static data access for document headers and their child tables; each method works on the
    /// connection and transaction it is given.
    /// </summary>
    public static class MdeBelegeData
    {
        /// <summary>
        /// Header table name, also used as the first table in the delete and error-reset batches.
        /// </summary>
        public const string TableBeleg = "abaMdeBelege";

        /// <summary>
        /// Composite key filter shared by every per-document statement; callers bind Mandant,
        /// SessionID, MachineID and MdeBelID.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        private const string defaultSollBelegQuerySqlite =
            "SELECT b.Mandant, b.MachineID, b.SessionID, b.MdeBelID, b.MdeBelegkennzeichen, b.MdeBelegart, b.Standort, b.InBearbeitung, b.SperrStatus, b.FarbeIdHex, b.Matchcode AS Feld1, strftime('%d.%m.%Y', b.Liefertermin) AS Feld2, b.Referenznummer AS Feld3, b.ReferenzBelID, IFNULL((SELECT COUNT(bp.MdeBelId)    FROM abaMdeBelegePositionen bp WHERE bp.MengeBasis > bp.MengeVerarbeitet   AND bp.Mandant = b.Mandant and bp.MachineID = b.MachineID AND bp.SessionID = b.SessionID AND bp.MdeBelID = b.MdeBelID), 0) AS AnzahlPositionen  , b.*  FROM abaMdeBelege b WHERE b.IstSollBeleg = -1 AND b.IstVerarbeitet = 0 AND b.IstBearbeitet = 0 AND exists (SELECT 1 FROM abaMdeBelegePositionen bp WHERE bp.InBearbeitung IS NULL AND bp.Mandant = b.Mandant and bp.MachineID = b.MachineID AND bp.SessionID = b.SessionID AND bp.MdeBelID = b.MdeBelID)";

        private const string defaultIVBelegeSqlite =
            "SELECT Mandant, ZaehllisteID AS ReferenzBelID, Zaehlliste AS Feld1 ,(select lo.USER_Standort FROM ELBELORLagerorte lo inner join ELBELORLagerplaetze l on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung inner join abaMdeIVLagerplaetze ml on ml.Mandant = l.Mandant and ml.PlatzID = l.PlatzID  where ml.Mandant = b.Mandant and ml.ZaehllisteID = b.ZaehllisteID order by lo.USER_Standort desc limit 1) as Standort, cast(IFNULL((SELECT COUNT(*) AS Expr1 FROM  abaMdeIVLagerplaetze AS ml WHERE (Mandant = b.Mandant) AND (ZaehllisteID = b.ZaehllisteID)), 0) as text) || ' Lagerplätze' AS Feld2, NULL AS Feld3, strftime('%d.%m.%Y', b.Zaehldatum) AS Feld4, 0 AS ReferenzVorID FROM KHKIVBelege AS b WHERE (IstVerbucht = 0)";

        /// <summary>
        /// New document ids come from the current local time via ToLongStamp.
        /// </summary>
        private static long GetNextMdeBelId()
        {
            return DateTime.Now.ToLongStamp();
        }

        /// <summary>
        /// Loads the full tree for one document, or null when the header is missing; positions,
        /// storage places and load carriers are read in the given transaction.
        /// </summary>
        public static MdeBeleg Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var item = conn.SelectByKey<MdeBeleg>(new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
            if (item == null)
                return null;

            // Positions are loaded with the document's Kennzeichen, so the header has to be read
            // first.
            item.Positionen = MdeBelegPositionenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, item.MdeBelegkennzeichen).ToList();

            // Each flattened position gets its Parent back-reference, which is not stored in the
            // database.
            foreach (var pos in item.PositionenFlattern())
            {
                pos.Parent = item;

                // Storage places are read one query per position, and only for ids above zero.
                if (pos.LagerPlatzID > 0)
                    pos.Lagerplatz = LagerplatzData.Get(conn, trans, manId, pos.LagerPlatzID);
            }

            item.Ladungstraeger = MdeBelegeLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId).ToList();

            return item;
        }

        /// <summary>
        /// Writes a new document with all child rows; when mode is not None it also updates the
        /// referenced target document and, depending on sperrMode, the header or the touched
        /// positions of that target.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBeleg item, MdeBelegartenItem mdeBelegart, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            // An id of 0 means "not yet assigned"; Save relies on this to skip the delete for new
            // documents.
            if (item.MdeBelID == 0)
                item.MdeBelID = GetNextMdeBelId();
            if (string.IsNullOrWhiteSpace(item.MachineID))
                item.MachineID = Environment.MachineName;
            // Keys are updated before the child lists are gathered, so the gathered objects are
            // those present after UpdateKeys.
            item.UpdateKeys();

            // One list per child table, so each table gets a single bulk Insert call further down.
            var posLts = new List<MdeBelegPositionLadungstraeger>();
            var refs = new List<MdeBelegPositionReferenz>();
            var chargen = new List<MdeBelegPositionReferenzCh>();
            var chargenAnalysen = new List<MdeBelegPositionReferenzChAnalyse>();
            var serien = new List<MdeBelegPositionReferenzSn>();
            var paletten = new List<MdeBelegPositionReferenzPal>();
            var palettenCollies = new List<MdeBelegPositionReferenzPalColli>();
            var refCollies = new List<MdeBelegPositionReferenzColli>();
            
            foreach (var pos in item.PositionenFlattern())
            {
                foreach (var lt in pos.Ladungstraeger)
                    posLts.Add(lt);

                foreach (var r in pos.Referenzen)
                {
                    refs.Add(r);
                    chargen.AddRange(r.Chargen);
                    chargenAnalysen.AddRange(r.Chargen.SelectMany(c => c.Analysen));
                    serien.AddRange(r.Serien);
                    paletten.AddRange(r.Paletten);
                    palettenCollies.AddRange(r.Paletten.SelectMany(p => p.Collies));
                    refCollies.AddRange(r.Collies);
                }

                // Position images are moved onto the header's Bilder list so they are written
                // together with the header images.
                foreach (var bild in pos.Bilder)
                {
                    item.Bilder.Add(bild);
                }
            }

            // Keyed by target position id so that several positions pointing at the same target
            // position update it only once; the first loaded copy is kept.
            MdeBeleg targetSollBeleg = null;
            var updatedSollbelPos = new Dictionary<int, MdeBelegPosition>();

            // The target is found through the Referenz keys of the new document; if it no longer
            // exists, no target update happens and the document is still inserted.
            if (mode != SollBelegUpdateMode.None)
            {
                targetSollBeleg = conn.SelectByKey<MdeBeleg>(new { item.Mandant, SessionID = item.ReferenzSessionId, MachineID = item.ReferenzMachineId, MdeBelID = item.ReferenzMdeBelId }, trans);
                if (targetSollBeleg != null)
                {
                    // -1 is the true value for these flags, matching IstSollBeleg = -1 in the
                    // SQLite query.
                    if (sperrMode == SollBelegSperrMode.Beleg)
                    {
                        targetSollBeleg.IstBearbeitet = -1;
                    }
                    else if (sperrMode == SollBelegSperrMode.Position)
                    {
                        // mapping
                        var ids = item
                            .PositionenFlattern()
                            .Where(a => a.SollbelegBelPosId.GetValueOrDefault() != 0)
                            .Select(a => a.SollbelegBelPosId)
                            ;

                        // One key lookup per referenced position; ids of 0 or null were filtered
                        // out above.
                        foreach (var id in ids)
                        {
                            var sbPos = conn.SelectByKey<MdeBelegPosition>(new { item.Mandant, SessionID = item.ReferenzSessionId, MachineID = item.ReferenzMachineId, MdeBelID = item.ReferenzMdeBelId, MdeBelPosID = id.GetValueOrDefault() }, trans);
                            if (sbPos == null)
                                continue;     // Sollbelegposition gelöscht

                            sbPos.BearbeitetVon = item.MdeErfasser;
                            if (!updatedSollbelPos.ContainsKey(id.GetValueOrDefault()))
                                updatedSollbelPos.Add(id.GetValueOrDefault(), sbPos);
                        }
                    }

                    if (mode == SollBelegUpdateMode.Save)
                    {
                        // With a non-zero ZielbelegFortsetzenModus the target print flag is 0,
                        // otherwise 1; SaveAndDone below always sets 1.
                        item.ZielbelegDrucken = mdeBelegart.ZielbelegFortsetzenModus.GetValueOrDefault() != 0 ? (short)0 : (short)1;

                        targetSollBeleg.SperrStatus = 0;
                        targetSollBeleg.InBearbeitung = null;
                    }

                    // Save and SaveAndDone each change different target fields; other non-None
                    // modes only apply the sperrMode changes.
                    if (mode == SollBelegUpdateMode.SaveAndDone)
                    {
                        item.ZielbelegDrucken = 1;
                        targetSollBeleg.IstVerarbeitet = -1;
                    }
                }
            }

            // The connection is opened here because BeginTransaction below needs an open
            // connection.
            if (conn.State != ConnectionState.Open)
                conn.Open();

            // True only while a transaction opened here is still uncommitted; it tells the finally
            // block whether to roll back.
            bool needDispose = false;

            try
            {
                // only use defined db trans, no x saves
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    needDispose = true;
                }

                // Target updates and lock release run in the same transaction as the insert, so
                // without a caller transaction a failing insert also undoes them.
                if (targetSollBeleg != null)
                {
                    conn.Update(targetSollBeleg, trans);
                    foreach (var sbp in updatedSollbelPos.Values)
                        conn.Update(sbp, trans);

                    // Alle Sperren vom gesamten Sollbeleg müssen gelöst werden!
                    SollBelegData.RealieseLockedBeleg(conn, trans, targetSollBeleg.Mandant, targetSollBeleg.SessionID, targetSollBeleg.MachineID, targetSollBeleg.MdeBelID, item.Bearbeiter);
                }

                // Header first, then images, load carriers, positions and the deeper child levels,
                // each list in one call.
                conn.Insert(item, trans);
                MdebelegeBuilderData.Insert(conn, trans, item.Bilder);
                conn.Insert(item.Ladungstraeger, trans);
                conn.Insert(item.PositionenFlattern(), trans);
                conn.Insert(posLts, trans);
                conn.Insert(refs, trans);
                conn.Insert(chargen, trans);
                conn.Insert(chargenAnalysen, trans);
                conn.Insert(serien, trans);
                conn.Insert(paletten, trans);
                conn.Insert(palettenCollies, trans);
                conn.Insert(refCollies, trans);


                // Commit is called on whichever transaction is held, the caller's included, and
                // the connection is closed afterwards.
                trans.Commit();
                if (needDispose)
                    trans.Dispose();
                needDispose = false;
                conn.Close();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Reached with needDispose still true only when an exception left the own
                // transaction uncommitted: it is rolled back, disposed and the connection closed,
                // even if Rollback throws.
                if(needDispose)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Replaces a stored document: an id of 0 goes straight to Insert, which assigns a new id;
        /// otherwise the old rows are deleted first.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg, MdeBelegartenItem mdeBelegart, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            // delete existing; without a caller transaction the delete and the insert share one
            // opened here, so a failing insert leaves the document in place
            if (beleg.MdeBelID != 0 && trans == null)
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var ownTrans = conn.BeginTransaction();
                try
                {
                    Delete(conn, ownTrans, beleg.Mandant, beleg.SessionID, beleg.MachineID, beleg.MdeBelID);
                    Insert(conn, ownTrans, beleg, mdeBelegart, mode, sperrMode);
                }
                catch
                {
                    ownTrans.Rollback();
                    ownTrans.Dispose();
                    conn.Close();
                    throw;
                }
                // Insert has already committed ownTrans and closed the connection, so only
                // disposal remains.
                ownTrans.Dispose();
                return;
            }

            // With a caller transaction the delete and insert both run inside it.
            if (beleg.MdeBelID != 0)
                Delete(conn, trans, beleg.Mandant, beleg.SessionID, beleg.MachineID, beleg.MdeBelID);

            // insert
            Insert(conn, trans, beleg, mdeBelegart, mode, sperrMode);
        }

        /// <summary>
        /// Removes a document from the header and child tables in one batch of statements that all
        /// bind the same four key values.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var sql = "delete from " + TableBeleg + " where " + _clause + ";";
            sql += "delete from abaMdeBelegeLadungstraeger where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionen where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenLadungstraeger where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenReferenz where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenReferenzCh where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenReferenzChAnalysen where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenReferenzSn where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenReferenzPal where " + _clause + ";";
            sql += "delete from abaMdeBelegePositionenReferenzPalCollis where " + _clause + ";";

            conn.Execute(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
        }

        /// <summary>
        /// Resets error and warning texts on the document; only the header and position tables also
        /// get Status reset to 0.
        /// </summary>
        public static void ClearError(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            var sql = "update " + TableBeleg + " set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0 where " + _clause + ";";
            sql += " update abaMdeBelegePositionen set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0 where " + _clause + ";";
            sql += " update abaMdeBelegePositionenReferenz set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update abaMdeBelegePositionenReferenzCh set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update abaMdeBelegePositionenReferenzChAnalysen set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update abaMdeBelegePositionenReferenzSn set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update abaMdeBelegePositionenReferenzPal set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";

            conn.Execute(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
        }

        /// <summary>
        /// Removes single positions and their child rows; the key adds MdeBelPosID to the document
        /// key.
        /// </summary>
        public static void DeletePositions(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPosition> mdePosns)
        {
            var whereDelete =
                "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID and MdeBelPosId = @MdeBelPosID";

            var sql = "delete from abaMdeBelegePositionen where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenLadungstraeger where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenReferenz where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenReferenzCh where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenReferenzChAnalysen where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenReferenzSn where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenReferenzPal where " + whereDelete + ";";
            sql += "delete from abaMdeBelegePositionenReferenzPalCollis where " + whereDelete + ";";

            // One batch per position, so n positions mean n round trips; an empty sequence
            // executes nothing.
            foreach (var o in mdePosns)
                conn.Execute(sql, new
                {
                    o.Mandant,
                    o.SessionID,
                    o.MachineID,
                    o.MdeBelID,
                    o.MdeBelPosID,
                },
                trans);
        }

        /// <summary>
        /// Appends one position's load carriers, references and each reference's lots, lot
        /// analyses, serials, pallets, pallet collis and collis to the caller's lists; images are
        /// left to the caller.
        /// </summary>
        private static void FillPositionObjectFlat(
            MdeBelegPosition mdePos,
            List<MdeBelegPositionLadungstraeger> posLts,
            List<MdeBelegPositionReferenz> refs,
            List<MdeBelegPositionReferenzCh> chargen,
            List<MdeBelegPositionReferenzChAnalyse> chargenAnalysen,
            List<MdeBelegPositionReferenzSn> serien,
            List<MdeBelegPositionReferenzPal> paletten,
            List<MdeBelegPositionReferenzPalColli> palettenCollies,
            List<MdeBelegPositionReferenzColli> refCollies)
        {
            foreach (var lt in mdePos.Ladungstraeger)
                posLts.Add(lt);

            foreach (var r in mdePos.Referenzen)
            {
                refs.Add(r);
                chargen.AddRange(r.Chargen);
                chargenAnalysen.AddRange(r.Chargen.SelectMany(c => c.Analysen));
                serien.AddRange(r.Serien);
                paletten.AddRange(r.Paletten);
                palettenCollies.AddRange(r.Paletten.SelectMany(p => p.Collies));
                refCollies.AddRange(r.Collies);
            }
        }

        /// <summary>
        /// Inserts positions into existing documents; every position must already carry its
        /// document id and machine id.
        /// </summary>
        public static void InsertPositions(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPosition> items)
        {
            // All positions are checked before anything is written, so one invalid position throws
            // ArgumentException with nothing inserted.
            foreach (var mdePos in items)
            {
                if (mdePos.MdeBelID == 0)
                    throw new ArgumentException("No MdeBelId Defined");
                if (string.IsNullOrWhiteSpace(mdePos.MachineID))
                    throw new ArgumentException("No MaschineId Defined");

                mdePos.UpdateKeys();
            }

            var posLts = new List<MdeBelegPositionLadungstraeger>();
            var refs = new List<MdeBelegPositionReferenz>();
            var chargen = new List<MdeBelegPositionReferenzCh>();
            var chargenAnalysen = new List<MdeBelegPositionReferenzChAnalyse>();
            var serien = new List<MdeBelegPositionReferenzSn>();
            var paletten = new List<MdeBelegPositionReferenzPal>();
            var palettenCollies = new List<MdeBelegPositionReferenzPalColli>();
            var refCollies = new List<MdeBelegPositionReferenzColli>();
            var bilder = new List<MdeBelegeBilderItem>();

            // Children are gathered only after UpdateKeys ran on every position.
            foreach (var mpos in items)
            {
                FillPositionObjectFlat(mpos, posLts, refs, chargen, chargenAnalysen, serien, paletten, palettenCollies, refCollies);
                foreach (var bild in mpos.Bilder)
                    bilder.Add(bild);
            }

            if (conn.State != ConnectionState.Open)
                conn.Open();

            // A transaction is opened here only when the caller passed none; only that one is
            // rolled back and disposed on failure.
            var ownTrans = trans == null;
            if (ownTrans)
                trans = conn.BeginTransaction();

            try
            {
                MdebelegeBuilderData.Insert(conn, trans, bilder);
                conn.Insert(items, trans);
                conn.Insert(posLts, trans);
                conn.Insert(refs, trans);
                conn.Insert(chargen, trans);
                conn.Insert(chargenAnalysen, trans);
                conn.Insert(serien, trans);
                conn.Insert(paletten, trans);
                conn.Insert(palettenCollies, trans);
                conn.Insert(refCollies, trans);

                // Commit runs on the caller's transaction too, and the connection is closed on
                // success in both cases.
                trans.Commit();
            }
            catch
            {
                if (ownTrans)
                {
                    trans.Rollback();
                    trans.Dispose();
                    conn.Close();
                }
                throw;
            }

            if (ownTrans)
                trans.Dispose();
            conn.Close();
        }

        /// <summary>
        /// Replaces the given positions by deleting their rows and inserting them again in one
        /// transaction.
        /// </summary>
        public static void UpsertPositions(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPosition> items)
        {
            if (conn.State != ConnectionState.Open)
                conn.Open();

            var ownTrans = trans == null;
            if (ownTrans)
                trans = conn.BeginTransaction();

            try
            {
                DeletePositions(conn, trans, items);
                // InsertPositions commits the transaction and closes the connection
                InsertPositions(conn, trans, items);
            }
            catch
            {
                if (ownTrans)
                {
                    trans.Rollback();
                    trans.Dispose();
                    conn.Close();
                }
                throw;
            }

            // InsertPositions has already committed; the own transaction only needs disposing.
            if (ownTrans)
                trans.Dispose();
        }

        /// <summary>
        /// Lists open inventory count documents for a document type and site; a blank site matches
        /// rows whose Standort is NULL or empty.
        /// </summary>
        public static IEnumerable<MdeBelegListItem> GetIVBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string standort)
        {
            if (string.IsNullOrWhiteSpace(standort)) standort = "";

            // The document type supplies the configured source view; on SQLite the built-in query
            // replaces it.
            var bag = conn.SelectByKey<MdeBelegartenItem>(
                        new Dictionary<string, object> { { "Kennzeichen", mdeBelegkennzeichen } });

            var table = bag.SollbelegView;
            var standortFilter = conn.DBEngine() == DatabaseEngine.Sqlite ? " and IFNULL(Standort, '') = @standort" : " and ISNULL(Standort, '') = @standort";

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                table = "(" + defaultIVBelegeSqlite + ") v";
            // Outside SQLite the type must name a source view, otherwise ArgumentException.
            if (string.IsNullOrWhiteSpace(table))
                throw new ArgumentException("MdeBelegart: '" + mdeBelegkennzeichen + "'. Kein IVBeleg Datenherkunft definiert.");

            var syntax = "select * from " + table + $" where Mandant = @manId {standortFilter}";

            return conn.Query<MdeBelegListItem>(
                syntax,
                new { manId, standort },
                trans);
        }

        /// <summary>
        /// Lists target documents a user may open, sorted by the configured order; a blank site
        /// matches NULL or empty Standort.
        /// </summary>
        public static IEnumerable<MdeBelegListItem> GetSollBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user, string standort)
        {
            if (string.IsNullOrWhiteSpace(standort)) standort = "";

            var bag = conn.SelectByKey<MdeBelegartenItem>(
                        new Dictionary<string, object> { { "Kennzeichen", mdeBelegkennzeichen } });

            var table = bag.SollbelegView;
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                table = "(" + defaultSollBelegQuerySqlite + ") v";

            var standortFilter = conn.DBEngine() == DatabaseEngine.Sqlite ? " and IFNULL(Standort, '') = @standort" : " and ISNULL(Standort, '') = @standort";

            if (string.IsNullOrWhiteSpace(table))
                throw new ArgumentException("MdeBelegart: '" + mdeBelegkennzeichen + "'. Kein Sollbelege Datenherkunft definiert.");

            // The SQL filter is a coarse substring match on InBearbeitung with backslashes
            // removed; SQL Server joins strings with +, which SQLite replaces with ||.
            var syntax =
                "select * from " + table
                + " where Mandant = @manId " +
                " and (InBearbeitung IS NULL OR replace(InBearbeitung, '\\', '') like '%' + @user + '%') and MdeBelegkennzeichen = @mdeBelegkennzeichen" +
                $"{standortFilter}"
                + " order by " + GetSortierung(conn, trans, manId, mdeBelegkennzeichen);
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                syntax = syntax.Replace("'%' + @user + '%'", "'%' || @user || '%'");

            var query =
               conn.Query<MdeBelegListItem>(
                   syntax,
                   new { manId, user = user.Replace(@"\", ""), mdeBelegkennzeichen, standort },
                   trans);

            // Soll-Belege, bei denen man alle Posiitionen selber bereits bearbeitet hat, darf man nicht nochmal öffnen
            return query.Where(a => string.IsNullOrEmpty(a.InBearbeitung) || a.InBearbeitung.Replace(@"\", "").Split(',').Select(x => x.Trim().ToLower()).Contains(user.Replace(@"\", "").ToLower()));
        }

        /// <summary>
        /// Returns at most 20 documents entered by the user, highest MdeBelID first, read from the
        /// view stored for that user; without a view the result is empty.
        /// </summary>
        public static IEnumerable<MdeBelegListItem> GetErfassteBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string user)
        {
            var view = conn.ExecuteScalar<string>("select IstBelegView from abaMdeUser where UserName = @user", new { user }, trans);
            if (string.IsNullOrWhiteSpace(view))
                return Enumerable.Empty<MdeBelegListItem>();

            var syntax = "select top 20 * from " + view +
                $" where Mandant = @manId " +
                $" and MdeErfasser = @user order by MdeBelID desc";

            // SQLite has no TOP, so the clause becomes LIMIT.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
            {
                syntax = syntax.Replace("select top 20", "select");
                syntax += " limit 20";
            }

            return conn.Query<MdeBelegListItem>(
                syntax,
                new { manId, user },
                trans);
        }

        /// <summary>
        /// Reads only the lock and progress columns of a document's positions; the other properties
        /// of the returned objects stay at their defaults.
        /// </summary>
        public static IEnumerable<MdeBelegPosition> GetSollBelegPositionsStatus(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
        {
            string sql = "select MdeBelPosID, InBearbeitung, SperrStatus, MengeVerarbeitet, BearbeitetVon from abaMdeBelegePositionen with (readuncommitted)" +
                    " where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

            // The readuncommitted hint lets SQL Server read rows other sessions are still changing
            // without waiting; SQLite has no table hints, so it is removed.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                sql = sql.Replace("with (readuncommitted)", "");

            var query = conn.Query<MdeBelegPosition>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);

            return query;
        }

        /// <summary>
        /// Returns the ORDER BY list for target document lists, read from property 10100.
        /// </summary>
        private static string GetSortierung(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen)
        {
            // Rows for Mandant 0 and for the given Mandant both qualify; ordering by Mandant
            // descending lets the Mandant's own value win, and Bereich must be '*' or contain the
            // Kennzeichen.
            var syntax = "select top 1 e.Wert from abaEigenschaften e with (readuncommitted)" +
                        String.Format(" where e.Mandant in (0, {0}) and e.Eigenschaft = {1}", manId, 10100) +
                        "  and (e.Bereich = '*' or e.Bereich like @bereich" +
                        ") order by e.Mandant desc, e.Bereich desc";

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
            {
                syntax = syntax.Replace("select top 1", "select");
                syntax = syntax.Replace("isnull(", "ifnull(");
                syntax = syntax.Replace("with (readuncommitted)", "");

                syntax += " limit 1";
            }

            // A stored list such as "Feld2;Feld1" becomes "Feld2,Feld1"; when none is found the
            // sort falls back to Feld2, ReferenzBelId.
            var list = conn.QueryFirstOrDefault<string>(syntax, new { bereich = "%" + mdeBelegkennzeichen + "%" }, trans);
            if (!string.IsNullOrWhiteSpace(list))
                return list.Replace(";", ",");
            else
                return " Feld2, ReferenzBelId";
        }

    }
}
