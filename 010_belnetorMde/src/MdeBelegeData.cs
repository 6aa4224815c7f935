/*
 * Reads, writes, archives and deletes MDE document headers together with their child rows,
 * choosing the live, history or archive tables through TableMode. Every per-document statement
 * reuses one where clause keyed by Mandant, SessionId, MachineID and MdeBelId, and each child
 * table is addressed with the same four values. Get builds the full object graph from the helper
 * data classes, and Insert writes it back parent before child. Save replaces a document by
 * deleting all rows of its key and inserting it again. The status methods record errors and
 * processed flags, and they add scanned quantities to the linked target document (Sollbeleg).
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;
using belnetor.Shared.FromSage;

namespace belnetor.Mde
{
    /// <summary>
    /// Stateless static class. Every method takes the connection and transaction from the caller,
    /// so all statements run inside the caller's transaction and nothing is committed here.
    /// </summary>
    public static class MdeBelegeData
    {
        public const string TableBeleg = "abaMdeBelege";
        public const string TableBelegHistorie = "abaMdeHistorieBelege";
        public const string TableBelegArchive = "abaMdeArchivBelege";
        /// <summary>
        /// Shared key filter for headers and children. A null machine id matches every machine of
        /// the session. When an MdeBeleg is passed as the parameter object, Dapper takes the values
        /// from its Mandant, SessionID, MachineID and MdeBelID properties.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = isnull(@MachineId, MachineID) and MdeBelID = @MdeBelId";

        /// <summary>
        /// Only Archiv and Historie have their own tables. Standard, None and any other value fall
        /// to the live table, which is why Delete with TableMode.None still removes live rows.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv:
                    return TableBelegArchive;

                case TableMode.Historie:
                    return TableBelegHistorie;

                default:
                    return TableBeleg;
            }
        }
        /// <summary>
        /// Derives an id from the local clock: the format yyMMddHHmmssfff gives a 15-digit number
        /// from year down to millisecond, which fits in a long.
        /// </summary>
        private static long GetNextMdeBelId()
        {
            // The one-millisecond pause spaces successive calls from one thread apart in time
            // before the clock is read.
            Thread.Sleep(1);
            return long.Parse(DateTime.Now.ToString("yyMMddHHmmssfff"));
        }

        /// <summary>
        /// Returns null when no header matches. Otherwise it loads positions, load carriers,
        /// properties and pictures for the same key from the table set of tableMode.
        /// </summary>
        public static MdeBeleg Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode tableMode = TableMode.Standard)
        {
            // The readuncommitted hint lets this read see rows that other open transactions have
            // written but not yet committed.
            string sql = "select * from " + GetModeTable(tableMode) + " with (readuncommitted) where " + _clause;
            var beleg = conn.QueryWithUserFieldsFirstOrDefault<MdeBeleg>(sql, new { Mandant = manId, SessionId = sessionId, MachineId = machineId, MdeBelId = mdeBelId }, trans);
            if (beleg == null)
                return null;
            // With no machine id given, the header's own MachineID is used for the child lookups,
            // so they target the machine actually found.
            if (string.IsNullOrWhiteSpace(machineId))
                machineId = beleg.MachineID;
            // A blank Arbeitsplatz is replaced in memory by the marker "<alle>"; nothing is
            // written back.
            if (string.IsNullOrWhiteSpace(beleg.Arbeitsplatz))
                beleg.Arbeitsplatz = "<alle>";
            beleg.Positionen = MdeBelegePositionenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, tableMode).ToList();
            // Sets Parent on every position that PositionenFlattern yields, so later code can
            // reach the header from any position.
            foreach (var pos in beleg.PositionenFlattern())
                pos.Parent = beleg;

            beleg.Ladungstraeger = MdeBelegeLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, tableMode).ToList();
            beleg.Eigenschaften = MdeBelegeEigenschaftenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, tableMode).ToList();
            beleg.Bilder = MdeBelegeBilderData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, tableMode).ToList();
            // The signature stored on the header is also appended to Bilder as a picture of type
            // Unterschrift. This happens only in the loaded object.
            if (beleg.Unterschrift != null)
            {
                beleg.Bilder.Add(new MdeBelegBild { Mandant = manId, MachineID = machineId, MdeBelID = mdeBelId, SessionID = sessionId, Bild = beleg.Unterschrift, BildTyp = MdeBildTyp.Unterschrift });
            }
            return beleg;
        }

        /// <summary>
        /// Always writes to the live table, whatever mode the document was loaded from.
        /// </summary>
        public static void UpdatePalettenDruckJobId(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET PalettenDruckJobId = @PalettenDruckJobId, StatusBearbeiter=@StatusBearbeiter, StatusDatum=@StatusDatum where " + _clause;
            conn.Execute(sql, beleg, trans);
        }

        /// <summary>
        /// Writes the result numbers and ids to the header. It then passes every reference of all
        /// flattened positions to the reference data class so the references are updated in the
        /// same transaction.
        /// </summary>
        public static void UpdateBelegResults(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET BelegnummerELBELOR=@BelegnummerELBELOR, BelIdELBELOR=@BelIdELBELOR, VorgangID=@VorgangID , PalettenDruckJobId = @PalettenDruckJobId, StatusBearbeiter=@StatusBearbeiter, StatusDatum=@StatusDatum where " + _clause;
            conn.Execute(sql, beleg, trans);

            MdeBelegePositionenReferenzData.UpdateBelegResults(conn, trans, beleg.PositionenFlattern().SelectMany(p => p.Referenzen));
        }

      
        /// <summary>
        /// Decides the processed flag and persists it with the error state. Example: 0 errors and 2
        /// warnings give processed and Status 0 when autoverarbeiten is false, but not processed
        /// and Status 1 when it is true. Any error always gives Status 1.
        /// </summary>
        public static void UpdateBelegStatusVerarbeitet(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg, bool autoverarbeiten)
        {
            beleg.IstVerarbeitet = (beleg.Errors.CountErrors <= 0 && !(autoverarbeiten && beleg.Errors.CountWarnings > 0));
            beleg.Status = (short)(beleg.IstVerarbeitet ? 0 : 1);
            // SynchErrors runs before the header and position updates, so both statements see the
            // state it leaves on the object.
            beleg.SynchErrors();
            UpdateBelegStatusVerarbeitet(conn, trans, beleg);
            MdeBelegePositionenData.UpdateError(conn, trans, beleg.PositionenFlattern());

            // The temporary scan and stock-ignore rows of this document are removed only after it
            // was processed. A failed document keeps them for the next attempt.
            if (!beleg.IstVerarbeitet)
                return;
            DeleteGescanntePositionen(conn, trans, beleg.Mandant, beleg.MachineID, beleg.MdeBelID);

        }

        /// <summary>
        /// Persists flags, error texts and status exactly as they are set on the object. Unlike the
        /// overload above, it derives nothing.
        /// </summary>
        public static void UpdateBelegStatusVerarbeitet(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET IstVerarbeitet=@IstVerarbeitet, IstBearbeitet=@IstBearbeitet , MdeFehler=@MdeFehler, MdeWarnungen=@MdeWarnungen, [Status]=@Status, StatusBearbeiter=@StatusBearbeiter, StatusDatum=@StatusDatum where " + _clause;
            conn.Execute(sql, beleg, trans);
        }

        public static void UpdateScanModus(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET ScanModus = @ScanModus, StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where " + _clause;
            conn.Execute(sql, beleg, trans);
        }
        public static void UpdateGeschaeftsjahr(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET Belegjahr = @Belegjahr, StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where " + _clause;
            conn.Execute(sql, beleg, trans);
        }
        /// <summary>
        /// Shortcut that writes the error state with Status 1.
        /// </summary>
        public static void UpdateError(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            UpdateError(conn, trans, beleg, 1);
        }

        public static void UpdateError(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg, int status)
        {
            beleg.SynchErrors();
            // The status is an int concatenated into the SQL text, while the other values are
            // bound as parameters from the document.
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET MdeFehler = @MdeFehler, MdeWarnungen = @MdeWarnungen, [Status] = " + status + ", StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where " + _clause;
            conn.Execute(sql, beleg, trans);
        }

        /// <summary>
        /// Writes only the two processing timestamps; StatusBearbeiter and StatusDatum stay
        /// unchanged.
        /// </summary>
        public static void UpdateVerarbeitetDatum(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET " +
                "VerarbeitetStartdatum = @VerarbeitetStartdatum, " +
                "VerarbeitetEndedatum = @VerarbeitetEndedatum " +
                "where " + _clause;
            conn.Execute(sql, beleg, trans);
        }

        /// <summary>
        /// Same pattern as the processing dates, for the print start and end timestamps.
        /// </summary>
        public static void UpdateGedrucktDatum(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " SET " +
                "GedrucktStartdatum = @GedrucktStartdatum, " +
                "GedrucktEndedatum = @GedrucktEndedatum " +
                "where " + _clause;
            conn.Execute(sql, beleg, trans);
        }

        /// <summary>
        /// Resets errors on recent failed documents after a waiting time. A document qualifies when
        /// its Belegdatum lies within the last errorResetMinutes, its last status change (or its
        /// Belegdatum if there is none) is at least errorResetMinutesWait old, its Status is
        /// non-zero, and it is neither processed nor a Sollbeleg. Example with 60 and 5: a document
        /// from 30 minutes ago whose status changed 10 minutes ago is reset; one changed 2 minutes
        /// ago is skipped.
        /// </summary>
        public static void ClearError(IDbConnection conn, IDbTransaction trans, short manId, string benutzerStatus, short errorResetMinutes, short errorResetMinutesWait, TableMode tableMode = TableMode.Standard)
        {
            string sql = "select Mandant, SessionId, MachineId, MdeBelId from " + GetModeTable(tableMode) + " with (readuncommitted) where Mandant = @Mandant " +
                        "and Belegdatum >= DateAdd(Minute, @errorResetMinutes * -1, GetDate()) " +
                        "and isnull(StatusDatum, Belegdatum) <= DateAdd(Minute, @errorResetMinutesWait * -1, GetDate()) " +
                        "and isnull([Status], 0) != 0 " +
                        "and IstVerarbeitet = 0 and IstSollBeleg = 0";
            var belege = conn.Query<MdeBelegKey>(sql, new { Mandant = manId, errorResetMinutes = errorResetMinutes, errorResetMinutesWait = errorResetMinutesWait }, trans);
            foreach (var b in belege)
            {
                // Each match is reloaded in full from tableMode. The clearing itself always writes
                // to the live tables.
                var beleg = Get(conn, trans, manId, b.SessionID, b.MachineID, b.MdeBelID, tableMode);
                beleg.StatusBearbeiter = benutzerStatus;
                beleg.StatusDatum = DateTime.Now;
                ClearError(conn, trans, beleg);
            }
        }

        /// <summary>
        /// Returns quietly on null. It sends one batch that clears error texts and sets Status 0 on
        /// the header and position rows. It also clears the error texts of the reference, charge,
        /// analysis, serial and pallet rows of the same key.
        /// </summary>
        public static void ClearError(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg)
        {
            if (beleg == null)
                return;
            string sql = "update " + GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0, StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where " + _clause + ";";
            sql += " update " + MdeBelegePositionenData.GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0 where " + _clause + ";";
            sql += " update " + MdeBelegePositionenReferenzData.GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update " + MdeBelegePositionenReferenzChData.GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update " + MdeBelegePositionenReferenzChAnalysenData.GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update " + MdeBelegePositionenReferenzSnData.GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            sql += " update " + MdeBelegePositionenReferenzPalData.GetModeTable(TableMode.Standard) + " set MdeFehler = NULL, MdeWarnungen = NULL where " + _clause + ";";
            conn.Execute(sql, beleg, trans);
        }

        /// <summary>
        /// For Archiv, the current live document is first saved as a new archive revision. In every
        /// mode the live rows are then deleted, so the archive copy is taken before its source
        /// disappears.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode tableModeBeforeDelete)
        {
            if (tableModeBeforeDelete == TableMode.Archiv)
                Save(conn, trans, Get(conn, trans, manId, sessionId, machineId, mdeBelId, TableMode.Standard), tableModeBeforeDelete);
            DeleteIntern(conn, trans, manId, sessionId, machineId, mdeBelId, TableMode.Standard);
        }

        /// <summary>
        /// Writes a complete document. It assigns a clock-based id when MdeBelID is 0 and the local
        /// machine name when MachineID is blank, before any key-dependent step.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBeleg item, TableMode saveMode = TableMode.Standard)
        {
            if (item.MdeBelID == 0)
                item.MdeBelID = GetNextMdeBelId();
            if (string.IsNullOrWhiteSpace(item.MachineID))
                item.MachineID = Environment.MachineName;

            // Archive rows are versioned by AenderungsNr. The next number is the highest one
            // stored for the key plus 1. When no row exists, max returns NULL, which Dapper maps
            // to 0, so the first archive copy gets 1 and the next gets 2.
            if (item.AenderungsNr == 0 && saveMode == TableMode.Archiv)
            {
                string sql = "select max(AenderungsNr) as AenderungsNr from " + GetModeTable(TableMode.Archiv) + " with (readuncommitted) where " + _clause;
                item.AenderungsNr = conn.ExecuteScalar<int>(sql, new { Mandant = item.Mandant, SessionID = item.SessionID, MachineID = item.MachineID, MdeBelID = item.MdeBelID }, trans) + 1;
            }

            // Runs after the id, machine and revision are final and before the child objects are
            // collected and written.
            item.UpdateKeys();
            var referenzen = new List<MdeBelegPositionReferenz>();
            var chargen = new List<MdeBelegPositionReferenzCh>();
            var analysen = new List<MdeBelegPositionReferenzChAnalyse>();
            var collis = new List<MdeBelegPositionReferenzColli>();
            var serien = new List<MdeBelegPositionReferenzSn>();
            var paletten = new List<MdeBelegPositionReferenzPal>();
            var palCollis = new List<MdeBelegPositionReferenzPalColli>();
            var eigenschaftenPositionen = new List<MdeBelegPositionEigenschaft>();
            var ladungstraeger = new List<MdeBelegPositionLadungstraeger>();
            // Walks every flattened position once. It gathers position-level and reference-level
            // children, including analyses nested in charges and collis nested in pallets, into
            // flat lists so each table can be filled in its own loop.
            foreach (var p in item.PositionenFlattern())
            {
                eigenschaftenPositionen.AddRange(p.Eigenschaften);
                ladungstraeger.AddRange(p.Ladungstraegers);
                foreach (var r in p.Referenzen)
                {
                    referenzen.Add(r);
                    chargen.AddRange(r.Chargen);
                    analysen.AddRange(r.Chargen.SelectMany(c => c.Analysen));
                    collis.AddRange(r.Collis);
                    serien.AddRange(r.Serien);
                    paletten.AddRange(r.Paletten);
                    palCollis.AddRange(r.Paletten.SelectMany(pal => pal.Collies));
                }
            }

            var tableMode = GetModeTable(saveMode);
            // Only the archive table receives the AenderungsNr column; for the live and history
            // tables it is left out of the generated insert.
            var exceptColumn = saveMode == TableMode.Archiv ? null : "AenderungsNr";
            // The insert statement is generated from the MdeBeleg type for the chosen table, and
            // the values are bound from the document's dynamic parameters.
            string sql1 = SqlBuilder.GetSqlInsertString<MdeBeleg>(conn, trans, tableMode, exceptColumns: exceptColumn, equalsOperators: false);
            conn.Execute(sql1, item.GetDynamicParameters(), trans);

            // Children are inserted after the header and in order of depth: header children,
            // positions, position children, references, then charges, analyses, collis, serials,
            // pallets and pallet collis. Each parent row exists before its children.
            foreach (var e in item.Eigenschaften)
                MdeBelegeEigenschaftenData.Insert(conn, trans, e, saveMode);
            foreach (var b in item.Bilder)
                MdeBelegeBilderData.Insert(conn, trans, b, saveMode);
            foreach (var l in item.Ladungstraeger)
                MdeBelegeLadungstraegerData.Insert(conn, trans, l, saveMode);
            foreach (var p in item.PositionenFlattern())
                MdeBelegePositionenData.Insert(conn, trans, p, saveMode);
            foreach (var e in eigenschaftenPositionen)
                MdeBelegePositionenEigenschaftenData.Insert(conn, trans, e, saveMode);
            foreach (var l in ladungstraeger)
                MdeBelegePositionenLadungstraegerData.Insert(conn, trans, l, saveMode);
            foreach (var r in referenzen)
                MdeBelegePositionenReferenzData.Insert(conn, trans, r, saveMode);
            foreach (var c in chargen)
                MdeBelegePositionenReferenzChData.Insert(conn, trans, c, saveMode);
            foreach (var a in analysen)
                MdeBelegePositionenReferenzChAnalysenData.Insert(conn, trans, a, saveMode);
            foreach (var c in collis)
                MdeBelegePositionenReferenzColliData.Insert(conn, trans, c, saveMode);
            foreach (var s in serien)
                MdeBelegePositionenReferenzSnData.Insert(conn, trans, s, saveMode);
            foreach (var p in paletten)
                MdeBelegePositionenReferenzPalData.Insert(conn, trans, p, saveMode);
            foreach (var p in palCollis)
                MdeBelegePositionenReferenzPalCollisData.Insert(conn, trans, p, saveMode);
        }

        /// <summary>
        /// Replaces a document in the target table set. In live and history mode an existing id
        /// first deletes every row of its key. A zero id skips the delete and lets Insert generate
        /// an id. Archive mode goes straight to Insert, which adds a new revision.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeBeleg beleg, TableMode saveMode)
        {
            // update is not possible, because all subtables are not clean (all are saved on delete) and objects can be changed
            if (beleg.MdeBelID != 0 && saveMode != TableMode.Archiv) //archiv always write a new entry
                DeleteIntern(conn, trans, beleg.Mandant, beleg.SessionID, beleg.MachineID, beleg.MdeBelID, saveMode);
            Insert(conn, trans, beleg, saveMode);
        }

        /// <summary>
        /// Moves the linked Sollbeleg into the history tables. This happens only when this document
        /// is processed, is not a Sammelbeleg, the mandant property read here is non-zero, and the
        /// Sollbeleg exists and is itself processed.
        /// </summary>
        public static void SaveSollbelegToHistorie(IDbConnection conn, IDbTransaction trans, MdeBeleg mdeBeleg)
        {
            if (!mdeBeleg.IstVerarbeitet)
                return;
            if (mdeBeleg.IstSammelbeleg)
                return; // Sammelbelege können auswählt wierden. Wenn ein Sammelbeleg aus Histrie gelöscht wird, wird der nicht in der Sammelbelegauswahl gefunden
            // A stored value of 0, or the default of 0 when none is read, leaves the Sollbeleg in
            // the live tables.
            if (MandantPropertyManager.GetShortValue(conn, trans, mdeBeleg.Mandant, 250200449, (short)0) == 0)
                return;
            var solbBeleg = GetSollBeleg(conn, trans, mdeBeleg, TableMode.Standard);
            if (solbBeleg == null)
                return;
            if (!solbBeleg.IstVerarbeitet)
                return;
            // The Sollbeleg is copied to history before its live rows are deleted. TableMode.None
            // makes Delete skip the archive copy.
            Insert(conn, trans, solbBeleg, TableMode.Historie);
            if (solbBeleg.MdeBelID != 0)
                Delete(conn, trans, solbBeleg.Mandant, solbBeleg.SessionID, solbBeleg.MachineID, solbBeleg.MdeBelID, TableMode.None);
        }

        /// <summary>
        /// A link exists only with a non-blank reference machine and a positive reference id. A
        /// missing reference session is read as 0.
        /// </summary>
        public static MdeBeleg GetSollBeleg(IDbConnection conn, IDbTransaction trans, MdeBeleg mdeBeleg, TableMode mode)
        {
            if (!string.IsNullOrWhiteSpace(mdeBeleg.ReferenzMachineId) && (mdeBeleg.ReferenzMdeBelId??0) > 0)
                return Get(conn, trans, mdeBeleg.Mandant, mdeBeleg.ReferenzSessionId??0 , mdeBeleg.ReferenzMachineId, mdeBeleg.ReferenzMdeBelId??0, mode);
            else 
                return null;
        }
        /// <summary>
        /// Skips Sammelbelege, loads the Sollbeleg from the live tables and delegates. A missing
        /// Sollbeleg is handled by the overload.
        /// </summary>
        public static void UpdateSollBelegMengeVerarbeitet(IDbConnection conn, IDbTransaction trans, MdeBeleg mdeBeleg, bool autoverarbeiten)
        {
            if (mdeBeleg.IstSammelbeleg)
                return; // wird jetzt bei der Belegverarbeitung erladen
            var sollBeleg = GetSollBeleg(conn, trans, mdeBeleg, TableMode.Standard);

            UpdateSollBelegMengeVerarbeitet(conn, trans, mdeBeleg, sollBeleg, autoverarbeiten);
        }

        /// <summary>
        /// Adds the processed quantities of this document's article positions to the matching
        /// positions of the Sollbeleg, then persists them.
        /// </summary>
        public static void UpdateSollBelegMengeVerarbeitet(IDbConnection conn, IDbTransaction trans, MdeBeleg mdeBeleg, MdeBeleg sollBeleg,bool autoverarbeiten)
        {
            if (mdeBeleg.IstSammelbeleg)
                return; // wird jetzt bei der Belegverarbeitung erladen
            // Same processed rule as UpdateBelegStatusVerarbeitet. Here the flag is only set on
            // the object and is set even when there is no Sollbeleg.
            mdeBeleg.IstVerarbeitet = (mdeBeleg.Errors.CountErrors <= 0 && !(autoverarbeiten && mdeBeleg.Errors.CountWarnings > 0));
            if (sollBeleg == null)
                return;

            foreach (var mdePos in mdeBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel))
            {
                // The target position is found by matching its MdeBelPosID against the scanned
                // position's SollbelegBelPosId. Positions without a match are skipped.
                var sollPos = sollBeleg.PositionenFlattern().FirstOrDefault(p => p.MdeBelPosID == mdePos.SollbelegBelPosId);
                if (sollPos == null)
                    continue;
                foreach (var posRef in mdePos.Referenzen)
                {
                    // A target reference must agree on type, position id and sub-position id.
                    // References without such a match add nothing.
                    var sollPosRef = sollPos.Referenzen.Find(r => r.ReferenzTyp == posRef.ReferenzTyp && r.ReferenzBelPosID == posRef.ReferenzBelPosID && r.ReferenzBelPosStID == posRef.ReferenzBelPosStID);
                    if (sollPosRef == null)
                        continue;
                    decimal menge = posRef.MengeVerarbeitet ?? 0;
                    // When the two positions count in different MengeArt, the quantity is first
                    // converted to the base amount using the scanned unit, then into the target
                    // position's unit, and only then added.
                    if (sollPos.MengeArt != mdePos.MengeArt)
                    {
                        menge = mdePos.MengenCalculator.GetMengeBasis(menge, mdePos.MengeArt.GetValueOrDefault());
                        menge = mdePos.MengenCalculator.GetMenge(menge, sollPos.MengeArt.GetValueOrDefault());
                    }

                    // Accumulates rather than overwrites: a target reference already at 5 that
                    // receives 3 ends at 8. The position total is then recomputed as the sum of
                    // its references.
                    sollPosRef.MengeVerarbeitet = (sollPosRef.MengeVerarbeitet ?? 0) + menge;
                }
                // falls es keine Referenzen gab
                if (sollPos.Referenzen.Count > 0)
                    sollPos.MengeVerarbeitet = sollPos.Referenzen.Sum(r => r.MengeVerarbeitet ?? 0);
                else
                {
                    // Without target references, the scanned position's own processed quantity is
                    // converted the same way and added directly to the target position.
                    decimal menge = mdePos.MengeVerarbeitet ?? 0;
                    if (sollPos.MengeArt != mdePos.MengeArt)
                    {
                        menge = mdePos.MengenCalculator.GetMengeBasis(menge, mdePos.MengeArt.GetValueOrDefault());
                        menge = mdePos.MengenCalculator.GetMenge(menge, sollPos.MengeArt.GetValueOrDefault());
                    }

                    sollPos.MengeVerarbeitet = (sollPos.MengeVerarbeitet ?? 0) + menge;

                }
                // Clears BearbeitetVon on every target position that received quantities.
                sollPos.BearbeitetVon = null;
            }
            UpdateSollbelegVerarbeitet(conn, trans, sollBeleg, mdeBeleg);

        }

        /// <summary>
        /// Throws ArgumentException for anything that is not a Sollbeleg. It writes the position
        /// and reference quantities first, then works out and writes the completion flags.
        /// </summary>
        private static void UpdateSollbelegVerarbeitet(IDbConnection conn, IDbTransaction trans, MdeBeleg sollBeleg, MdeBeleg mdeBeleg)
        {
            if (!sollBeleg.IstSollBeleg)
                throw new ArgumentException("Function is only for sollbeleg");

            MdeBelegePositionenData.UpdateVerarbeitet(conn, trans, sollBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel));
            MdeBelegePositionenReferenzData.UpdateBelegStatusMengeVerarbeitet(conn, trans, sollBeleg.PositionenFlattern().SelectMany(p => p.Referenzen));

            // A Sollbeleg that is already edited and processed keeps its flags; only the
            // quantities above were written.
            if (sollBeleg.IstBearbeitet && sollBeleg.IstVerarbeitet)
                return;
            

            // Complete when no article position has processed less than ordered. Example: ordered
            // 10 and processed 8 on one position leaves it incomplete; a missing quantity counts
            // as 0.
            var istBearbeitet = !sollBeleg.PositionenFlattern().Any(p =>p.PosType == MdePositionsType.Artikel && (p.MengeVerarbeitet ?? 0) < (p.Menge ?? 0));
            // An incomplete Sollbeleg can still count as complete when target documents are to be
            // printed, the document type locks by position, and the query below finds no
            // positions.
            if (!istBearbeitet && (mdeBeleg.ZielbelegDrucken ?? 0) != 0)
            {
                var belegart = MdeBelegartData.Get(conn, trans, mdeBeleg.MdeBelegkennzeichen, true, "abaMdeBelegarten");
                if (belegart.SollbelegSperrModus.GetValueOrDefault() == MdeSollbelegSperrModus.Position)
                {
                    //There is at least one position that has been verifiend or at least one position has already been used by scanvitation in the prozess (reference verarbeitet != null)
                    var positionen = MdeBelegePositionenData.GetMdeBelegePositionenBearbeitetSollbeleg(conn, trans, mdeBeleg.Mandant, mdeBeleg);
                    if (!positionen.Any())
                        istBearbeitet = true;
                }
            }
            // Both flags always get the same value, so a Sollbeleg is either open on both or
            // closed on both.
            sollBeleg.IstBearbeitet = istBearbeitet;
            sollBeleg.IstVerarbeitet = istBearbeitet;

            string sql = "update abaMdeBelege set IstVerarbeitet = @IstVerarbeitet, IstBearbeitet = @IstBearbeitet " +
            " where " + _clause;
            conn.Execute(sql, sollBeleg, trans);
        }


        /// <summary>
        /// Convenience overload that filters by reference type and document id, with no position
        /// filter and no document-type condition.
        /// </summary>
        public static IEnumerable<MdeBeleg> GetMdeBelegeKoepfeByReferenz(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string referenzTyp, int referenzBelID)
        {
            return GetMdeBelegeKoepfeByReferenz(conn, trans, manId, mdeBelegkennzeichen, referenzTyp, referenzBelID, 0, null);
        }
        /// <summary>
        /// Returns headers whose own reference fields or any of whose position references match.
        /// Each filter is added only when its value is non-blank or greater than 0. Example:
        /// referenzBelPosID 0 leaves positions unfiltered.
        /// </summary>
        public static IEnumerable<MdeBeleg> GetMdeBelegeKoepfeByReferenz(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string referenzTyp, int referenzBelID, int referenzBelPosID, string mdeBelegartenClause)
        {
            // The left join yields one row per matching reference, so the mapped headers pass
            // through Distinct before properties are loaded.
            string sql = "select b.* from " + GetModeTable(TableMode.Standard) + " b with (readuncommitted) " +
                         "left join " + MdeBelegePositionenReferenzData.GetModeTable(TableMode.Standard) + " bpr with (readuncommitted) on b.Mandant = bpr.Mandant and b.MachineId = bpr.MachineId and b.SessionId = bpr.SessionId and b.MdeBelId = bpr.MdeBelId " +
                         "where b.Mandant = @manId ";
            if (referenzTyp != null && !string.IsNullOrWhiteSpace(referenzTyp))
                sql += "and (bpr.ReferenzTyp=@referenzTyp or b.ReferenzTyp = @referenzTyp)";
            if (referenzBelID > 0)
                sql += " and (bpr.ReferenzBelID=@referenzBelID or b.ReferenzBelID=@referenzBelID)";
            if (referenzBelPosID > 0)
                sql += " and bpr.ReferenzBelPosID=@referenzBelPosID";
            if (mdeBelegkennzeichen != null && !string.IsNullOrWhiteSpace(mdeBelegkennzeichen))
                sql += " and b.MdeBelegkennzeichen=@mdeBelegkennzeichen";
            // The caller's condition text is placed inside a subquery over abaMdeBelegarten,
            // limiting the result to the Kennzeichen values it selects.
            if (mdeBelegartenClause != null && !string.IsNullOrWhiteSpace(mdeBelegartenClause))
                sql += " and b.MdeBelegkennzeichen in (select Kennzeichen from abaMdeBelegarten where " + mdeBelegartenClause + ")";
            var koepfe = conn.QueryWithUserFields<MdeBeleg>(sql, new { manId = manId, mdeBelegkennzeichen = mdeBelegkennzeichen, referenzTyp = referenzTyp, referenzBelID, referenzBelPosID }, trans).Distinct();
            // Only properties are loaded for each header; positions and other children stay empty.
            foreach (var koepf in koepfe)
                koepf.Eigenschaften = MdeBelegeEigenschaftenData.Get(conn, trans, manId, koepf.SessionID, koepf.MachineID, koepf.MdeBelID, TableMode.Standard).ToList();
            return koepfe;
        }

        /// <summary>
        /// Finds headers of the same document type that point to the same Sollbeleg through
        /// reference type, machine, session and id. The passed document matches too when it is
        /// stored in the live table.
        /// </summary>
        public static IEnumerable<MdeBeleg> GetMdeBelegeKoepfeBySollbeleg(IDbConnection conn, IDbTransaction trans, short manId, MdeBeleg mdeBeleg)
        {
            string sql = "select * from " + GetModeTable(TableMode.Standard) + " with (readuncommitted) where Mandant = @manId and MdeBelegkennzeichen=@MdeBelegkennzeichen AND ReferenzTyp=@ReferenzTyp and ReferenzMachineId=@ReferenzMachineId  and ReferenzSessionId=@ReferenzSessionId and ReferenzMdeBelId=@ReferenzMdeBelId";
            var koepfe = conn.QueryWithUserFields<MdeBeleg>(sql, new { manId, mdeBeleg.MdeBelegkennzeichen, mdeBeleg.ReferenzTyp, mdeBeleg.ReferenzMachineId, mdeBeleg.ReferenzSessionId, mdeBeleg.ReferenzMdeBelId}, trans);
            return koepfe;
        }

        /// <summary>
        /// Ändert die Anzahl der zu druckenden Zielbelege
        /// </summary>
        public static void UpdateZielBelegDrucken(IDbConnection conn, IDbTransaction trans, MdeBeleg mdeBeleg)
        {
            string sql = "update " + GetModeTable(TableMode.Standard) + " set ZielbelegDrucken=@ZielbelegDrucken where Mandant = @Mandant AND abaMdeBelege.SessionID = @SessionID AND abaMdeBelege.MdeBelID = @MdeBelID";
            conn.Execute(sql, mdeBeleg, trans);

        }

        /// <summary>
        /// Deletes the temporary scan rows and stock-ignore rows of one document in one batch.
        /// These tables are matched by Mandant, machine and id; the session is not used.
        /// </summary>
        private static void DeleteGescanntePositionen(IDbConnection conn, IDbTransaction trans, short manId, string machineId, long mdeBelId)
        {
            var check = new { Mandant = manId, MachineID = machineId, MdeBelID = mdeBelId };
            string sql = "delete from abaTmpMDEGescanntePositionen where Mandant=@Mandant and MachineId=@MachineID and MdeBelId=@MdeBelID;";
            sql += "delete from abaTmpMDEIgnoreLagerBestand where Mandant=@Mandant and MachineId=@MachineID and MdeBelId=@MdeBelID";
            conn.Execute(sql, check, trans);
        }

        /// <summary>
        /// Mandant-wide cleanup: removes temporary scan and stock-ignore rows whose document in the
        /// live table has IstVerarbeitet = -1.
        /// </summary>
        public static void DeleteGescanntePositionen(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var check = new { Mandant = manId };
            string sql = "delete from abaTmpMDEGescanntePositionen where Mandant=@Mandant and ( " +
                         "exists (select 1 from abaMdeBelege m where m.IstVerarbeitet = -1 " +
                                            "and m.Mandant = abaTmpMDEGescanntePositionen.Mandant and m.MachineId = abaTmpMDEGescanntePositionen.MachineID and m.MdeBelId = abaTmpMDEGescanntePositionen.MdeBelID) " +
                        ");";
            sql += "delete from abaTmpMDEIgnoreLagerBestand where Mandant=@Mandant and ( " +
                         "exists (select 1 from abaMdeBelege m where m.IstVerarbeitet = -1 " +
                                            "and m.Mandant = abaTmpMDEIgnoreLagerBestand.Mandant and m.MachineId = abaTmpMDEIgnoreLagerBestand.MachineID and m.MdeBelId = abaTmpMDEIgnoreLagerBestand.MdeBelID) " +
                        ");";
            conn.Execute(sql, check, trans);
        }


        /// <summary>
        /// Deletes the header and every child table of the chosen mode in one batch using the
        /// shared key, then removes the temporary scan rows. Save relies on this complete removal
        /// before it inserts again.
        /// </summary>
        private static void DeleteIntern(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, TableMode tableMode)
        {
            string sql = "delete from " + GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegeLadungstraegerData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegeEigenschaftenData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegeBilderData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenEigenschaftenData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenLadungstraegerData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzChData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzChAnalysenData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzColliData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzSnData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzPalData.GetModeTable(tableMode) + " where " + _clause + ";";
            sql += "delete from " + MdeBelegePositionenReferenzPalCollisData.GetModeTable(tableMode) + " where " + _clause + ";";
            conn.Execute(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
            DeleteGescanntePositionen(conn, trans, manId, machineId, mdeBelId);
        }
    }
}
