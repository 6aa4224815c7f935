/*
 * Loads, writes, deletes and resets MDE documents that are stored across header, position and
 * reference tables, all keyed by Mandant, SessionId, MachineID and MdeBelID. Writing works by
 * flattening: MdeBelegFlat or FillPositionObjectFlat walks a document's object tree into one list
 * per child table, and each list is then passed to conn.Insert. Save and UpsertPositions replace
 * stored rows by deleting them and inserting the current object state. Every method that starts
 * its own transaction rolls it back on failure and closes the connection. InsertBeleg and
 * InsertPositions commit whatever transaction they run on, including one passed in by the caller.
 */
#nullable enable

using belnetor.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml.Serialization;

namespace belnetor.MdeNext.Data
{
    public static partial class MdeBelegeData
    {
        #region constants

        public const string TableBeleg = "abaMdeBelege";

       
        /// <summary>
        /// Delete and ClearError append this clause to every statement, so one parameter object
        /// fills all of them.
        /// </summary>
        const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID";

        #endregion constants

        #region local methodes

        /// <summary>
        /// The ID is derived from the current local time through ToLongStamp, and InsertBeleg uses
        /// it only when the document has no ID yet.
        /// </summary>
        static long GetNextMdeBelId()
        {
            return DateTime.Now.ToLongStamp();
        }

        #endregion local methodes

        #region read
        /// <summary>
        /// Returns null when no header row matches. Otherwise it builds the document graph: the
        /// positions are loaded with the header's MdeBelegkennzeichen, each position is linked back
        /// to the header and given its storage place, and then the header-level load carriers are
        /// loaded.
        /// </summary>
        public static MdeBeleg? Get(IDbConnection conn, IDbTransaction? trans
            , short manId, int sessionId, string machineId
            , long mdeBelId)
        {
            var query = $"select * from {TableBeleg} where {_clause}";

            MdeBeleg? mdeBeleg = conn.QueryWithUserFieldsFirstOrDefault<MdeBeleg>(query, new { Mandant = manId, SessionID = sessionId, machineId, mdeBelId }, trans);
            
            if (mdeBeleg == null)
            {
                return null;
            }

            //Positionsdetails abrufen.
            mdeBeleg.Positionen = MdeBelegPositionenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, mdeBeleg.MdeBelegkennzeichen).ToList();
           
            // Every position that PositionenFlattern yields points back to this header through
            // Parent.
            foreach (var p in mdeBeleg.PositionenFlattern())
            {
                p.Parent = mdeBeleg;

                // IDs of 0 or below skip the lookup, and each position that does name a storage
                // place costs one extra query.
                if (p.LagerPlatzID > 0)
                {
                    p.Lagerplatz = LagerplatzData.Get(conn, trans, manId, p.LagerPlatzID);
                }
            }
          
            //den Rest ohne Details
            mdeBeleg.Ladungstraeger = MdeBelegeLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId).ToList();

            return mdeBeleg;
        }

        #endregion read

        #region create
        /// <summary>
        /// Fills in missing keys and lets MdeBelegFlat prepare any target-document updates. It then
        /// writes everything in one transaction, first the target-document update and lock release,
        /// then the header and all child collections. On success it commits and closes the
        /// connection.
        /// </summary>
        public static void InsertBeleg(IDbConnection conn, IDbTransaction? trans, MdeBeleg item, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            // An ID of 0 marks a new document, and the item is changed in place, so the caller
            // sees the assigned MdeBelID afterwards.
            if (item.MdeBelID == 0)
            {
                item.MdeBelID = GetNextMdeBelId();
            }

            // A blank or whitespace MachineID is replaced by the name of the machine running the
            // code.
            if (string.IsNullOrWhiteSpace(item.MachineID))
            {
                item.MachineID = Environment.MachineName;
            }

            // UpdateKeys runs after both defaults, so it sees the final MdeBelID and MachineID.
            item.UpdateKeys();

            //Beleg auftrennen und an Angeforderten Soll-Beleg anpassen.
            MdeBelegFlat mdeBelegFlat = new MdeBelegFlat(item);

            // This runs with the caller's transaction, which may still be null, before this method
            // opens the connection or starts a transaction of its own.
            mdeBelegFlat.InitSollBelegUpdates(conn, trans, mode, sperrMode);

            //conn erst öffnen, wenn evtl. Soll-Belege gesperrt wurden , welche korrigiert werden müssen
            bool selftrans = false;

            // A connection that is already open is reused, but the success path closes it either
            // way.
            if (conn.State != ConnectionState.Open)
            {
                conn.Open();
            }

            try
            {
                //weiter wie bisher
                if (trans == null)
                {
                    // Only a transaction started here is rolled back by the finally block.
                    trans = conn.BeginTransaction();
                    selftrans = true;
                }

                //SollBelege und Positionen updaten falls vorhanden
                if (mdeBelegFlat.SollBeleg != null)
                {
                    // This block runs only for a non-null SollBeleg. The target header is updated,
                    // UpdateBearbeitet is called for each position in SollBelegPositionen, and the
                    // lock is released.
                    conn.Update(trans, mdeBelegFlat.SollBeleg);

                    foreach (var pos in mdeBelegFlat.SollBelegPositionen)
                    {
                        MdeBelegPositionenData.UpdateBearbeitet(conn, trans, pos);
                    }

                    // The lock is released with the new document's Bearbeiter, on the same
                    // transaction as the inserts that follow.
                    SollBelegData.RealieseLockedBeleg(conn, trans
                            , mdeBelegFlat.SollBeleg.Mandant
                            , mdeBelegFlat.SollBeleg.SessionID
                            , mdeBelegFlat.SollBeleg.MachineID
                            , mdeBelegFlat.SollBeleg.MdeBelID
                            , mdeBelegFlat.Beleg.Bearbeiter);
                }

                //Beleg Einfügen
                conn.Insert(trans, mdeBelegFlat.Beleg);
                // Header and position pictures go through the generic Insert here, unlike
                // InsertPositions, which uses MdebelegeBuilderData.Insert.
                conn.Insert(trans, mdeBelegFlat.Bilder);
                // Header-level load carriers are taken straight from the header, while
                // position-level ones were collected by MdeBelegFlat.
                conn.Insert(trans, mdeBelegFlat.Beleg.Ladungstraeger);
                conn.Insert(trans, mdeBelegFlat.Positions);
                conn.Insert(trans, mdeBelegFlat.PositionsLadungstraeger);
                conn.Insert(trans, mdeBelegFlat.Referenzen);
                conn.Insert(trans, mdeBelegFlat.Chargen);
                conn.Insert(trans, mdeBelegFlat.ChargenAnalysen);
                conn.Insert(trans, mdeBelegFlat.Seriennummern);
                conn.Insert(trans, mdeBelegFlat.Paletten);
                conn.Insert(trans, mdeBelegFlat.PalettenCollies);
                conn.Insert(trans, mdeBelegFlat.ReferenzenCollies);

                // The commit happens even when the transaction came from the caller. In Save, for
                // example, the delete and this insert share one transaction, and both are
                // committed here.
                trans.Commit();
                // A caller's transaction is not disposed here and remains the caller's to dispose.
                if (selftrans)
                {
                    trans.Dispose();
                }

                // Clearing the flag stops the finally block from rolling back a transaction that
                // is already committed.
                selftrans = false;

                conn.Close();
            }
            finally
            {
                // selftrans is still true only if an exception occurred while this method owned
                // the transaction, for example in an insert or in Commit itself.
                if (selftrans)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        // The inner finally disposes and closes even when Rollback throws, and in
                        // that case the Rollback exception replaces the original one.
                        trans.Dispose();
                        conn.Close();
                    }
                }
            }
        }

        private partial class MdeBelegFlat
        {
            /// <summary>
            /// Beleg and Positions are set once in the constructor, and Positions, the flattened
            /// position list, is the source of every other position-level list.
            /// </summary>
            public MdeBeleg Beleg { get; init; }

            public List<MdeBelegPosition> Positions { get; init; }

            /// <summary>
            /// SollBeleg can only be assigned inside this class, and while it is null InsertBeleg
            /// skips the whole target-document block.
            /// </summary>
            public MdeBeleg? SollBeleg { get; private set; }

            public List<MdeBelegPositionLadungstraeger> PositionsLadungstraeger { get; } = new List<MdeBelegPositionLadungstraeger>();

            public List<MdeBelegPositionReferenz> Referenzen { get; } = new List<MdeBelegPositionReferenz>();

            public List<MdeBelegPositionReferenzCh> Chargen { get; } = new List<MdeBelegPositionReferenzCh>();

            public List<MdeBelegPositionReferenzChAnalyse> ChargenAnalysen { get; } = new List<MdeBelegPositionReferenzChAnalyse>();

            public List<MdeBelegPositionReferenzSn> Seriennummern { get; } = new List<MdeBelegPositionReferenzSn>();

            public List<MdeBelegPositionReferenzPal> Paletten { get; } = new List<MdeBelegPositionReferenzPal>();

            public List<MdeBelegPositionReferenzPalColli> PalettenCollies { get; } = new List<MdeBelegPositionReferenzPalColli>();

            public List<MdeBelegPositionReferenzColli> ReferenzenCollies { get; } = new List<MdeBelegPositionReferenzColli>();

            public List<MdeBelegeBilderItem> Bilder { get; } = new List<MdeBelegeBilderItem>();

            /// <summary>
            /// InsertBeleg passes these positions to UpdateBearbeitet, and the list stays empty
            /// unless something inside this class fills it.
            /// </summary>
            public List<MdeBelegPosition> SollBelegPositionen { get; private set; } = new List<MdeBelegPosition>();

            /// <summary>
            /// Walks the positions once. For each position it appends the load carriers and
            /// references, and for each reference the charges, their analyses, serial numbers,
            /// pallets, pallet collis and reference collis. Pictures are collected last, first from
            /// the header and then from every position. Empty collections give empty lists, which
            /// InsertBeleg still passes to Insert.
            /// </summary>
            public MdeBelegFlat(MdeBeleg beleg)
            {
                Beleg = beleg;
                Positions = beleg.PositionenFlattern().ToList();

                foreach (var pos in Positions)
                {
                    foreach (var posLt in pos.Ladungstraeger)
                    {
                        PositionsLadungstraeger.Add(posLt);
                    }

                    foreach (var r in pos.Referenzen)
                    {
                        Referenzen.Add(r);
                        Chargen.AddRange(r.Chargen);
                        // Analyses sit two levels below the reference, under its charges, so
                        // SelectMany flattens them, and pallet collis are flattened the same way
                        // through the pallets.
                        ChargenAnalysen.AddRange(r.Chargen.SelectMany(c => c.Analysen));
                        Seriennummern.AddRange(r.Serien);
                        Paletten.AddRange(r.Paletten);
                        PalettenCollies.AddRange(r.Paletten.SelectMany(p => p.Collies));
                        ReferenzenCollies.AddRange(r.Collies);
                    }
                }

                Bilder.AddRange(beleg.Bilder);
                Bilder.AddRange(Positions.SelectMany(a => a.Bilder));
            }

            #region SollBelege

            /// <summary>
            /// Returns true when some position in Positions names sollPos through its
            /// SollbelegBelPosId.
            /// </summary>
            private bool IstSollPositionZugeordnet(MdeBelegPosition sollPos)
            {
                return Positions.Any(p => p.SollbelegBelPosId == sollPos.MdeBelPosID);
            }

            #endregion SollBelege
        }

        #endregion create

        #region delete

        /// <summary>
        /// Removes one document with a single command of ten semicolon-separated delete statements
        /// that share the same four parameters. Positions and their children are matched on the
        /// document key alone, so all of them go. A key that matches nothing deletes nothing and
        /// raises no error.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction? trans
            , short manId, int sessionId, string machineId
            , long mdeBelId)
        {
            // Because every part is constant, the whole batch is a compile-time constant string.
            const string deleteSql =
                $"delete from {MdeBelegeData.TableBeleg} where {_clause};" +
                $"delete from {MdeBelegeLadungstraegerData.TableBelegeLadungstraeger} where {_clause};" +
                $"delete from abaMdeBelegePositionen where {_clause};" +
                $"delete from abaMdeBelegePositionenLadungstraeger where {_clause};" +
                $"delete from abaMdeBelegePositionenReferenz where {_clause};" +
                $"delete from abaMdeBelegePositionenReferenzCh where {_clause};" +
                $"delete from abaMdeBelegePositionenReferenzChAnalysen where {_clause};" +
                $"delete from abaMdeBelegePositionenReferenzSn where {_clause};" +
                $"delete from abaMdeBelegePositionenReferenzPal where {_clause};" +
                $"delete from abaMdeBelegePositionenReferenzPalCollis where {_clause};";

            conn.Execute(deleteSql, new { Mandant = manId, SessionID = sessionId, machineId = machineId, mdeBelId = mdeBelId }, trans);
        }

        /// <summary>
        /// Resets the error state of one document. MdeFehler and MdeWarnungen become NULL in the
        /// header, the positions and five reference tables, and only the header and the positions
        /// also get Status set to 0.
        /// </summary>
        public static void ClearError(IDbConnection conn, IDbTransaction? trans
            , short manId, int sessionId, string machineId
            , long mdeBelId)
        {
            // The column is written as [Status], which is SQL Server identifier quoting.
            const string sql =
                $"update {MdeBelegeData.TableBeleg} set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0 where {_clause};" +
                $" update abaMdeBelegePositionen set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0 where {_clause};" +
                $" update abaMdeBelegePositionenReferenz set MdeFehler = NULL, MdeWarnungen = NULL where {_clause};" +
                $" update abaMdeBelegePositionenReferenzCh set MdeFehler = NULL, MdeWarnungen = NULL where {_clause};" +
                $" update abaMdeBelegePositionenReferenzChAnalysen set MdeFehler = NULL, MdeWarnungen = NULL where {_clause};" +
                $" update abaMdeBelegePositionenReferenzSn set MdeFehler = NULL, MdeWarnungen = NULL where {_clause};" +
                $" update abaMdeBelegePositionenReferenzPal set MdeFehler = NULL, MdeWarnungen = NULL where {_clause};";

            conn.Execute(sql, new { Mandant = manId, SessionID = sessionId, machineId = machineId, mdeBelId = mdeBelId }, trans);
        }
        #endregion delete

        #region save

        /// <summary>
        /// A MdeBelID of 0 marks a new document, which goes straight to InsertBeleg. Otherwise the
        /// stored rows are deleted first and the document is written again from the object.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction? trans, MdeBeleg beleg, SollBelegUpdateMode mode, SollBelegSperrMode sperrMode)
        {
            //wenn wir von einem existierenden MDE-Buch ausgehen, dann zuerst löschen
            if (beleg.MdeBelID != 0)
            {
                // With a null trans the delete and the insert share one transaction opened here,
                // so a failing insert leaves the document in place.
                if (trans == null)
                {
                    if (conn.State != ConnectionState.Open)
                    {
                        conn.Open();
                    }

                    // With a null trans, ownTrans is handed to both calls. InsertBeleg then sees a
                    // non-null transaction, so it does not roll back by itself, but it does commit
                    // ownTrans and close the connection, which leaves only Dispose to do here.
                    var ownTrans = conn.BeginTransaction();
                    try
                    {
                        Delete(conn, ownTrans, beleg.Mandant, beleg.SessionID, beleg.MachineID, beleg.MdeBelID);
                        InsertBeleg(conn, ownTrans, beleg, mode, sperrMode);
                    }
                    catch
                    {
                        // A failure in Delete or InsertBeleg also undoes the delete, so the stored
                        // document stays, and the exception is rethrown unchanged.
                        ownTrans.Rollback();
                        ownTrans.Dispose();
                        conn.Close();
                        throw;
                    }

                    ownTrans.Dispose();
                    return;
                }

                // With a caller's transaction, both steps run in it, and InsertBeleg commits it.
                Delete(conn, trans, beleg.Mandant, beleg.SessionID, beleg.MachineID, beleg.MdeBelID);
            }

            //und erneut erzeugen
            InsertBeleg(conn, trans, beleg, mode, sperrMode);
        }
        #endregion save

        #region Positions

        /// <summary>
        /// Deletes each given position and its children from nine tables, with one command per
        /// position, and leaves the header and the header-level load carriers untouched. An empty
        /// sequence deletes nothing.
        /// </summary>
        public static void DeletePositions(IDbConnection conn, IDbTransaction? trans, IEnumerable<MdeBelegPosition> mdePosns)
        {
            // Adding MdeBelPosId to the document key limits each execution to one position's rows.
            string q1 = $"Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineID and MdeBelID = @MdeBelID and MdeBelPosId = @mdeBelPosId";

            string delete =
                $"delete from abaMdeBelegePositionen where {q1};" +
                $"delete from abaMdeBelegePositionenLadungstraeger where {q1};" +
                $"delete from abaMdeBelegePositionenReferenz where {q1};" +
                $"delete from abaMdeBelegePositionenReferenzCh where {q1};" +
                $"delete from abaMdeBelegePositionenReferenzChAnalysen where {q1};" +
                $"delete from abaMdeBelegePositionenReferenzSn where {q1};" +
                $"delete from abaMdeBelegePositionenReferenzPal where {q1};" +
                $"delete from abaMdeBelegePositionenReferenzPalCollis where {q1};" +
                $"delete from abaMdeBelegePositionenReferenzCollis where {q1};";

            foreach (var x in mdePosns)
            {
                // The parameters come from each position itself, so positions of different
                // documents can be mixed in one call.
                conn.Execute(delete, new { Mandant = x.Mandant, SessionID = x.SessionID, machineId = x.MachineID, mdeBelId = x.MdeBelID, mdeBelPosId = x.MdeBelPosID }, trans);
            }
        }
        /// <summary>
        /// Checks and prepares every position before touching the database, flattens their children
        /// into one list per table, and then inserts everything in one transaction and commits it.
        /// items is enumerated several times, so it must yield the same objects each time for the
        /// UpdateKeys changes to reach the inserts.
        /// </summary>
        public static void InsertPositions(IDbConnection conn, IDbTransaction? trans, IEnumerable<MdeBelegPosition> items)
        {
            foreach (var item in items)
            {
                // An invalid position throws ArgumentException before any row is written, but
                // positions checked before it already had UpdateKeys applied.
                if (item.MdeBelID == 0)
                {
                    throw new ArgumentException("No MdeBelId Defined");
                }

                if (string.IsNullOrWhiteSpace(item.MachineID))
                {
                    throw new ArgumentException("No MaschineId Defined");
                }

                item.UpdateKeys();
            }

            List<MdeBelegPositionLadungstraeger> posLts = new List<MdeBelegPositionLadungstraeger>();
            List<MdeBelegPositionReferenz> refs = new List<MdeBelegPositionReferenz>();
            List<MdeBelegPositionReferenzCh> chargen = new List<MdeBelegPositionReferenzCh>();
            List<MdeBelegPositionReferenzChAnalyse> chargenAnalysen = new List<MdeBelegPositionReferenzChAnalyse>();
            List<MdeBelegPositionReferenzSn> serien = new List<MdeBelegPositionReferenzSn>();
            List<MdeBelegPositionReferenzPal> paletten = new List<MdeBelegPositionReferenzPal>();
            List<MdeBelegPositionReferenzPalColli> palettenCollies = new List<MdeBelegPositionReferenzPalColli>();
            List<MdeBelegPositionReferenzColli> refCollies = new List<MdeBelegPositionReferenzColli>();
            List<MdeBelegeBilderItem> bilder = new List<MdeBelegeBilderItem>();

            foreach (var item in items)
            {
                // Only the direct children of each given position are collected, and the positions
                // themselves are inserted as given, without further flattening.
                FillPositionObjectFlat(item, posLts, refs, chargen, chargenAnalysen, serien, paletten, palettenCollies, refCollies);

                foreach (var bildItem in item.Bilder)
                {
                    bilder.Add(bildItem);
                }
            }

            if (conn.State != ConnectionState.Open)
            {
                conn.Open();
            }

            // ownTrans records that this method started the transaction, and only then is it
            // rolled back and disposed here.
            var ownTrans = trans == null;
            if (ownTrans)
            {
                trans = conn.BeginTransaction();
            }

            try
            {
                // MdebelegeBuilderData.Insert also writes the Id column on SQL Server.
                MdebelegeBuilderData.Insert(conn, trans, bilder);
                conn.Insert(trans, items);
                conn.Insert(trans, posLts);
                conn.Insert(trans, refs);
                conn.Insert(trans, chargen);
                conn.Insert(trans, chargenAnalysen);
                conn.Insert(trans, serien);
                conn.Insert(trans, paletten);
                conn.Insert(trans, palettenCollies);
                conn.Insert(trans, refCollies);

                // This also commits a caller's transaction, which is how UpsertPositions finishes
                // its delete and insert together.
                trans.Commit();
            }
            catch
            {
                // With a caller's transaction, the failure is only rethrown, and the rollback is
                // left to the caller.
                if (ownTrans)
                {
                    trans.Rollback();
                    trans.Dispose();
                    conn.Close();
                }

                throw;
            }

            if (ownTrans)
            {
                trans.Dispose();
            }

            // On success the connection is closed even when the caller supplied the transaction.
            conn.Close();
        }

        /// <summary>
        /// Appends one position's load carriers and references to the given lists, and for each
        /// reference its charges, charge analyses, serial numbers, pallets, pallet collis and
        /// reference collis. It follows the same rules as the MdeBelegFlat constructor but leaves
        /// pictures out.
        /// </summary>
        private static void FillPositionObjectFlat(MdeBelegPosition mdePos, List<MdeBelegPositionLadungstraeger> posLts, List<MdeBelegPositionReferenz> refs, List<MdeBelegPositionReferenzCh> chargen, List<MdeBelegPositionReferenzChAnalyse> chargenAnalysen, List<MdeBelegPositionReferenzSn> serien, List<MdeBelegPositionReferenzPal> paletten, List<MdeBelegPositionReferenzPalColli> palettenCollies, List<MdeBelegPositionReferenzColli> refCollies)
        {
            foreach (var mdePosLt in mdePos.Ladungstraeger)
            {
                posLts.Add(mdePosLt);
            }

            // Referenzen abfüllen
            foreach (var mdePosRef in mdePos.Referenzen)
            {
                refs.Add(mdePosRef);
                chargen.AddRange(mdePosRef.Chargen);
                chargenAnalysen.AddRange(mdePosRef.Chargen.SelectMany(c => c.Analysen));
                serien.AddRange(mdePosRef.Serien);
                paletten.AddRange(mdePosRef.Paletten);
                palettenCollies.AddRange(mdePosRef.Paletten.SelectMany(p => p.Collies));
                refCollies.AddRange(mdePosRef.Collies);
            }
        }

        /// <summary>
        /// Replaces the given positions by deleting their rows and inserting them again. With a
        /// null trans, T is begun here, both steps run on T, and InsertPositions commits T and
        /// closes the connection, which leaves only Dispose to do here. If either step throws,
        /// InsertPositions does not roll back a transaction it did not start, so the rollback
        /// happens in this method.
        /// </summary>
        public static void UpsertPositions(IDbConnection conn, IDbTransaction? trans, IEnumerable<MdeBelegPosition> items)
        {
            if (conn.State != ConnectionState.Open)
            {
                conn.Open();
            }

            var ownTrans = trans == null;
            if (ownTrans)
            {
                trans = conn.BeginTransaction();
            }

            try
            {
                // Deleting first means positions that already exist do not collide with the
                // inserted rows.
                DeletePositions(conn, trans, items);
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

            if (ownTrans)
            {
                trans.Dispose();
            }

            conn.Close();
        }
        #endregion Positions
    }
}
