/*
 * Reads, deletes and fills the tAbaWareneinsatz rows of one job, where a job is identified by
 * Mandant and an integer JobID. The fill methods compute nothing in C#. They pick one of the
 * dbo.abaWareneinsatzFillChargenWareneinsatz* stored procedures, pass it a charge, its place in a
 * tree and option flags, and let the procedure write the rows. The JobID is the shared state
 * between calls. A fill given a jobId of 0 or less draws a new number from one locked Random and
 * hands it back by ref, so later fills can add to the same job. The VonBis variants first clear
 * the job, then either send the whole charge range to one procedure as a filter text or run the
 * single-charge fill once per matching charge.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;
using NCalc;
using belnetor.Shared.FromSage;

namespace belnetor.RENROZO.Chargen.Wareneinsatz
{
    public static class WareneinsatzData
    {
        private const int WareneinsatzModeIn = 0;
        private const int WareneinsatzModeOut = 1;

        #region GetJobData

        /// <summary>
        /// The table name is put into the SQL text with string.Format because SQL Server can't take
        /// object names as parameters. Only the values are bound.
        /// </summary>
        private const string Table = "tAbaWareneinsatz";

        private const string ItemClause = "ID = @ID";
        /// <summary>
        /// The READUNCOMMITTED hint lets this read go ahead without waiting for locks held by a
        /// running fill, so it can also see rows that are not yet committed. If no row has this ID,
        /// the result is the type's default value. If several rows match, the first row read is
        /// returned.
        /// </summary>
        public static WareneinsatzItem Get(IDbConnection conn, IDbTransaction trans, int id)
        {
            var sql = string.Format("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", Table, ItemClause);
            var param = new { ID = id };
            return (conn.QueryFirstOrDefault<WareneinsatzItem>(sql, param, trans));
        }


        private const string JobIdClause = "Mandant = @Mandant AND JobID = @JobID";
        /// <summary>
        /// Returns every row of one job for a Mandant, with the same dirty-read hint as Get. Dapper
        /// buffers Query results by default, so the caller gets a complete list, which is empty
        /// when the job has no rows.
        /// </summary>
        public static IEnumerable<WareneinsatzItem> GetList(IDbConnection conn, IDbTransaction trans, short mandantId, int jobId)
        {
            var sql = string.Format("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", Table, JobIdClause);
            var param = new { Mandant = mandantId, JobID = jobId };
            return conn.Query<WareneinsatzItem>(sql, param, trans);
        }

        /// <summary>
        /// Deletes all rows of one job inside the caller's transaction, so a rollback brings them
        /// back. The VonBis fills call this first so that a reused job number starts empty.
        /// </summary>
        public static void ClearWareneinsatz(IDbConnection conn, IDbTransaction tran, short mandantId, int jobId)
        {
            var sql = string.Format("DELETE FROM {0} WHERE {1}", Table, JobIdClause);
            var param = new { Mandant = mandantId, JobID = jobId };

            conn.Execute(sql, param, tran);
        }

        /// <summary>
        /// Seeded from the hash of a new Guid, so each process gets its own sequence of job
        /// numbers.
        /// </summary>
        private static readonly System.Random JobIdRandom = new System.Random(System.Guid.NewGuid().GetHashCode());
        /// <summary>
        /// System.Random is not thread-safe. Every draw goes through this lock so that concurrent
        /// callers can't corrupt the generator's state.
        /// </summary>
        private static readonly object JobIdRandomLock = new object();

        /// <summary>
        /// Job numbers are random in 1..32766, because Random.Next excludes the upper bound; they
        /// are not reserved. One shared generator is used, but two calls can still give the same
        /// value by chance, and another job may already use the number.
        /// </summary>
        private static int GetWareneinsatzJobIdIntern()
        {
            lock (JobIdRandomLock)
            {
                return (JobIdRandom.Next(1, short.MaxValue));
            }
        }

        /// <summary>
        /// Gives the caller two different job numbers, so two fills can write separate sets of
        /// rows. Neither number is checked against rows that already exist in the table.
        /// </summary>
        public static void GetWareneinsatzJobIdInOut(out int jobIdIn, out int jobIdOut)
        {
            jobIdIn = GetWareneinsatzJobIdIntern();
            jobIdOut = 0;
            // GetWareneinsatzJobIdIntern never returns 0, so only the jobIdIn check matters. If
            // both calls give the same value, the loop draws again.
            do
            {
                jobIdOut = GetWareneinsatzJobIdIntern();
            } while ((jobIdOut == 0) || (jobIdOut == jobIdIn));
        }

        /// <summary>
        /// Entry point for a top-level charge. It builds the root key as article::variant::charge:
        /// article "A100", variant 3 and charge "C7" give "A100::3::C7". It then calls the full
        /// overload with level 0, parent ID 0 and structure ID 0. maxEbene is passed on unchanged.
        /// </summary>
        public static void FillChargenWareneinsatzIn(IDbConnection conn, IDbTransaction tran,
            short mandantId, ref int jobId, int connId, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, int maxAnzahlRueckmeldungen,
            bool mitPaletten, bool noDetails, int maxEbene, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung, bool isDebug)
        {
            var rootCharge = string.Format("{0}::{1}::{2}", artikelnummer, auspraegungId, charge);
            FillChargenWareneinsatzIn(conn, tran,
                mandantId, ref jobId, connId, artikelnummer, auspraegungId, charge, mitPpsRueck, maxAnzahlRueckmeldungen,
                mitPaletten, noDetails, rootCharge, 0, maxEbene, 0, 0, inOutKombiniert, useFreigabeStatusRueckmeldung, isDebug);
        }

        /// <summary>
        /// Sends one charge to an In procedure. A caller that already knows where the charge sits
        /// in a tree passes rootCharge, ebene, parentId and strukturId itself; the short overload
        /// fills them in for the root.
        /// </summary>
        public static void FillChargenWareneinsatzIn(IDbConnection conn, IDbTransaction tran, 
            short mandantId, ref int jobId, int connId, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, int maxAnzahlRueckmeldungen,
            bool mitPaletten, bool noDetails, string rootCharge, int ebene, int maxEbene, int parentId, int strukturId, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung, bool isDebug)
        {
            // A jobId of 0 or less is replaced by a new random number and written back through the
            // ref parameter. A caller passing 0 might get 517 back, and can then pass 517 to the
            // next fill so its rows join the same job. A positive value is kept as it is.
            if (jobId <= 0) jobId = GetWareneinsatzJobIdIntern();

            string sql;
            object param;
            // The combined procedure takes @MitMengen and both @FMFreigabeStatus and
            // @MAFreigabeStatus. The plain In procedure takes @WEFreigabeStatus instead and has no
            // @MitMengen. Both get the In mode value.
            if (inOutKombiniert)
            {
                // Each procedure parameter is set from a Dapper parameter of the same name with a
                // p prefix. Dapper binds these by name, so every @pX here needs a property of that
                // exact name in the anonymous object below.
                sql = "EXECUTE dbo.abaWareneinsatzFillChargenWareneinsatzInOut "
                      + " @ConnID = @pConnID"
                      + ", @JobID = @pJobID"
                      + ", @Modus = @pModus"
                      + ", @Mandant = @pMandant"
                      + ", @Artikelnummer = @pArtikelnummer"
                      + ", @AuspraegungID = @pAuspraegungID"
                      + ", @Charge = @pCharge"
                      + ", @RootCharge = @pRootCharge"
                      + ", @Ebene = @pEbene"
                      + ", @MaxEbene = @pMaxEbene"
                      + ", @ParentID = @pParentID"
                      + ", @StrukturID = @pStrukturID"
                      + ", @MitPps = @pMitPps"
                      + ", @MaxAnzahlRueckmeldungen = @pMaxAnzahlRueckmeldungen"
                      + ", @Kumuliert = @pKumuliert"
                      + ", @MitPaletten = @pMitPaletten"
                      + ", @MitMengen = @pMitMengen"
                      + ", @FMFreigabeStatus = NULL"
                      + ", @MAFreigabeStatus = NULL"
                      + ", @UseFreigabeStatusRueckmeldung = @pUseFreigabeStatusRueckmeldung"
                      + ", @IsDebug = @pIsDebug"
                      + ", @Returnvalue = @pReturnvalue OUTPUT ";
                // Most flags go as 0/1 ints, but pMitPps and pMitPaletten go as bool and so reach
                // the server as bit. pMitMengen is always 1 here because this branch only runs
                // when inOutKombiniert is true. pReturnvalue is sent as 0 in a plain anonymous
                // object, so Dapper passes it as input only and nothing reads a value back from
                // it.
                param = new
                             {
                                 pConnID = connId
                                 , pJobID = jobId
                                 , pModus = (short)WareneinsatzModeIn
                                 , pMandant = mandantId
                                 , pArtikelnummer = artikelnummer
                                 , pAuspraegungID = auspraegungId
                                 , pCharge = charge
                                 , pRootCharge = rootCharge
                                 , pEbene = ebene
                                 , pMaxEbene = maxEbene
                                 , pParentID = parentId
                                 , pStrukturID = strukturId
                                 , pMitPps = mitPpsRueck
                                 , pMaxAnzahlRueckmeldungen = maxAnzahlRueckmeldungen
                                 , pKumuliert = noDetails ? 1 : 0
                                 , pMitPaletten = mitPaletten
                                 , pMitMengen = inOutKombiniert ? 1 : 0
                                 , pUseFreigabeStatusRueckmeldung = useFreigabeStatusRueckmeldung ? 1 : 0
                                 , pIsDebug = isDebug ? 1 : 0
                                 , pReturnvalue = 0
                             };
            }
            else
            {
                // The plain In procedure gets the same values except @MitMengen, and a fixed NULL
                // for @WEFreigabeStatus.
                sql = "EXECUTE dbo.abaWareneinsatzFillChargenWareneinsatzIn "
                      + " @ConnID = @pConnID"
                      + ", @JobID = @pJobID"
                      + ", @Modus = @pModus"
                      + ", @Mandant = @pMandant"
                      + ", @Artikelnummer = @pArtikelnummer"
                      + ", @AuspraegungID = @pAuspraegungID"
                      + ", @Charge = @pCharge"
                      + ", @RootCharge = @pRootCharge"
                      + ", @Ebene = @pEbene"
                      + ", @MaxEbene = @pMaxEbene"
                      + ", @ParentID = @pParentID"
                      + ", @StrukturID = @pStrukturID"
                      + ", @MitPps = @pMitPps"
                      + ", @MaxAnzahlRueckmeldungen = @pMaxAnzahlRueckmeldungen"
                      + ", @MitPaletten = @pMitPaletten"
                      + ", @WEFreigabeStatus = NULL"
                      + ", @Kumuliert = @pKumuliert"
                      + ", @UseFreigabeStatusRueckmeldung = @pUseFreigabeStatusRueckmeldung"
                      + ", @IsDebug = @pIsDebug"
                      + ", @Returnvalue = @pReturnvalue OUTPUT ";
                param = new
                    {
                        pConnID = connId
                        , pJobID = jobId
                        , pModus = (short)WareneinsatzModeIn
                        , pMandant = mandantId
                        , pArtikelnummer = artikelnummer
                        , pAuspraegungID = auspraegungId
                        , pCharge = charge
                        , pRootCharge = rootCharge
                        , pEbene = ebene
                        , pMaxEbene = maxEbene
                        , pParentID = parentId
                        , pStrukturID = strukturId
                        , pMitPps = mitPpsRueck
                        , pMaxAnzahlRueckmeldungen = maxAnzahlRueckmeldungen
                        , pMitPaletten = mitPaletten
                        , pKumuliert = noDetails ? 1 : 0
                        , pUseFreigabeStatusRueckmeldung = useFreigabeStatusRueckmeldung ? 1 : 0
                        , pIsDebug = isDebug ? 1 : 0
                        , pReturnvalue = 0
                    };
            }

            var connectionTimeout = conn.ConnectionTimeout;

            // A command timeout of 0 means no time limit for SqlClient, so a deep charge tree can
            // run as long as it needs. The procedure's result is not read, and errors it raises
            // come back to the caller as exceptions, leaving the transaction for the caller to
            // roll back.
            conn.Execute(sql, param, tran, 0);
        }

        /// <summary>
        /// Same entry point as the In version, but for the Out direction. The root key is built the
        /// same way, and the call starts at level 0 with parent and structure IDs 0.
        /// </summary>
        public static void FillChargenWareneinsatzOut(IDbConnection conn, IDbTransaction tran, 
            short mandantId, ref int jobId, int connId, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, int maxAnzahlRueckmeldungen,
            bool mitPaletten, bool noDetails, int maxEbene, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung, bool isDebug)
        {
            var rootCharge = string.Format("{0}::{1}::{2}", artikelnummer, auspraegungId, charge);
            FillChargenWareneinsatzOut(conn, tran,
                mandantId, ref jobId, connId, artikelnummer, auspraegungId, charge, mitPpsRueck, maxAnzahlRueckmeldungen,
                mitPaletten, noDetails, rootCharge, 0, maxEbene, 0, 0, inOutKombiniert, useFreigabeStatusRueckmeldung, isDebug);
        }

        public static void FillChargenWareneinsatzOut(IDbConnection conn, IDbTransaction tran, 
            short mandantId, ref int jobId, int connId, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, int maxAnzahlRueckmeldungen,
            bool mitPaletten, bool noDetails, string rootCharge, int ebene, int maxEbene, int parentId, int strukturId, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung, bool isDebug)
        {
            // The ref handling of jobId is the same as in the In overload, so In and Out fills can
            // share a job number only if the caller passes it in.
            if (jobId <= 0) jobId = GetWareneinsatzJobIdIntern();

            string sql;
            object param;
            if (inOutKombiniert)
            {
                sql = "EXECUTE dbo.abaWareneinsatzFillChargenWareneinsatzInOut "
                      + " @ConnID = @pConnID"
                      + ", @JobID = @pJobID"
                      + ", @Modus = @pModus"
                      + ", @Mandant = @pMandant"
                      + ", @Artikelnummer = @pArtikelnummer"
                      + ", @AuspraegungID = @pAuspraegungID"
                      + ", @Charge = @pCharge"
                      + ", @RootCharge = @pRootCharge"
                      + ", @Ebene = @pEbene"
                      + ", @MaxEbene = @pMaxEbene"
                      + ", @ParentID = @pParentID"
                      + ", @StrukturID = @pStrukturID"
                      + ", @MitPps = @pMitPps"
                      + ", @MaxAnzahlRueckmeldungen = @pMaxAnzahlRueckmeldungen"
                      + ", @Kumuliert = @pKumuliert"
                      + ", @MitPaletten = @pMitPaletten"
                      + ", @MitMengen = @pMitMengen"
                      + ", @FMFreigabeStatus = NULL"
                      + ", @MAFreigabeStatus = NULL"
                      + ", @UseFreigabeStatusRueckmeldung = @pUseFreigabeStatusRueckmeldung"
                      + ", @IsDebug = @pIsDebug"
                      + ", @Returnvalue = @pReturnvalue OUTPUT ";
                // Identical to the combined In parameters apart from pModus, so the combined
                // procedure decides the direction from @Modus alone.
                param = new
                    {
                        pConnID = connId
                        , pJobID = jobId
                        , pModus = (short)WareneinsatzModeOut
                        , pMandant = mandantId
                        , pArtikelnummer = artikelnummer
                        , pAuspraegungID = auspraegungId
                        , pCharge = charge
                        , pRootCharge = rootCharge
                        , pEbene = ebene
                        , pMaxEbene = maxEbene
                        , pParentID = parentId
                        , pStrukturID = strukturId
                        , pMitPps = mitPpsRueck
                        , pMaxAnzahlRueckmeldungen = maxAnzahlRueckmeldungen
                        , pKumuliert = noDetails ? 1 : 0
                        , pMitPaletten = mitPaletten
                        , pMitMengen = inOutKombiniert ? 1 : 0
                        , pUseFreigabeStatusRueckmeldung = useFreigabeStatusRueckmeldung ? 1 : 0
                        , pIsDebug = isDebug ? 1 : 0
                        , pReturnvalue = 0
                    };
            }
            else
            {
                // The plain Out procedure takes no @MitMengen. Its only fixed status parameter is
                // @FMFreigabeStatus.
                sql = "EXECUTE dbo.abaWareneinsatzFillChargenWareneinsatzOut "
                      + " @ConnID = @pConnID"
                      + ", @JobID = @pJobID"
                      + ", @Modus = @pModus"
                      + ", @Mandant = @pMandant"
                      + ", @Artikelnummer = @pArtikelnummer"
                      + ", @AuspraegungID = @pAuspraegungID"
                      + ", @Charge = @pCharge"
                      + ", @RootCharge = @pRootCharge"
                      + ", @Ebene = @pEbene"
                      + ", @MaxEbene = @pMaxEbene"
                      + ", @ParentID = @pParentID"
                      + ", @StrukturID = @pStrukturID"
                      + ", @MitPps = @pMitPps"
                      + ", @MaxAnzahlRueckmeldungen = @pMaxAnzahlRueckmeldungen"
                      + ", @MitPaletten = @pMitPaletten"
                      + ", @FMFreigabeStatus = NULL"
                      + ", @Kumuliert = @pKumuliert"
                      + ", @UseFreigabeStatusRueckmeldung = @pUseFreigabeStatusRueckmeldung"
                      + ", @IsDebug = @pIsDebug"
                      + ", @Returnvalue = @pReturnvalue OUTPUT ";
                param = new
                    {
                        pConnID = connId
                        , pJobID = jobId
                        , pModus = (short)WareneinsatzModeOut
                        , pMandant = mandantId
                        , pArtikelnummer = artikelnummer
                        , pAuspraegungID = auspraegungId
                        , pCharge = charge
                        , pRootCharge = rootCharge
                        , pEbene = ebene
                        , pMaxEbene = maxEbene
                        , pParentID = parentId
                        , pStrukturID = strukturId
                        , pMitPps = mitPpsRueck
                        , pMaxAnzahlRueckmeldungen = maxAnzahlRueckmeldungen
                        , pMitPaletten = mitPaletten
                        , pKumuliert = noDetails ? 1 : 0
                        , pUseFreigabeStatusRueckmeldung = useFreigabeStatusRueckmeldung ? 1 : 0
                        , pIsDebug = isDebug ? 1 : 0
                        , pReturnvalue = 0
                    };
            }

            var connectionTimeout = conn.ConnectionTimeout;

            conn.Execute(sql, param, tran, 0);
        }

        /// <summary>
        /// Fills one job with every charge of an article and variant from chargeVon to chargeBis,
        /// both ends included. The job is cleared first, so rows from an earlier run under the same
        /// number are removed before the new fill.
        /// </summary>
        public static void FillChargenWareneinsatzInVonBis(IDbConnection conn, IDbTransaction tran, 
            short mandantId, ref int jobId, int connId, string artikelnummer, int auspraegungId, string chargeVon, string chargeBis, int maxEbene, bool mitPpsRueck, int maxAnzahlRueckmeldungen,
            bool mitPaletten, bool noDetails, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung, bool isDebug)
        {
            if (jobId <= 0) jobId = GetWareneinsatzJobIdIntern();
            // This has to come after the jobId line. Otherwise a caller passing 0 would clear job
            // 0 instead of the job the fill then writes to.
            ClearWareneinsatz(conn, tran, mandantId, jobId);

            // The combined procedure receives its charge selection as a WHERE fragment over
            // ELBELORChargen rather than as parameters. String values are converted with
            // ToSqlString, and the numbers are put into the text as they are. The fragment is
            // built for both branches, but only the combined branch sends it.
            string sql = $" ELBELORChargen.Mandant = {mandantId}" 
                         + " AND ELBELORChargen.Artikel = " + artikelnummer.ToSqlString()
                         + $" AND ELBELORChargen.AuspraegungID = {auspraegungId}";

            // Equal bounds give a single equality test, and different bounds give a range test.
            // With chargeVon and chargeBis both "C1", the fragment ends in Charge = followed by
            // the converted "C1"; with "C1" and "C9", it ends in a >= and <= pair. string.Equals
            // is ordinal and case-sensitive, so "c1" and "C1" take the range form.
            sql = sql + (string.Equals(chargeVon, chargeBis)
                ? " AND ELBELORChargen.Charge = " + chargeVon.ToSqlString()
                : " AND ELBELORChargen.Charge >= " + chargeVon.ToSqlString() + " AND ELBELORChargen.Charge <= " + chargeBis.ToSqlString());

            string execSql;
            object param;
            if (inOutKombiniert)
            {
                // The VonBis procedure takes no article, charge, level or tree parameters; these
                // reach it only through @FilterClause. Here every flag, including pMitPps and
                // pMitPaletten, is sent as a 0/1 int. @Returnvalue is not marked OUTPUT in this
                // call.
                execSql = "EXECUTE dbo.abaWareneinsatzFillChargenWareneinsatzInOutVonBis "
                          + " @ConnID = @pConnID"
                          + ", @JobID = @pJobID"
                          + ", @Modus = @pModus"
                          + ", @MaxEbene = @pMaxEbene"
                          + ", @MitPps = @pMitPps"
                          + ", @MaxAnzahlRueckmeldungen = @pMaxAnzahlRueckmeldungen"
                          + ", @Kumuliert = @pKumuliert"
                          + ", @MitPaletten = @pMitPaletten"
                          + ", @MitMengen = @pMitMengen"
                          + ", @FMFreigabeStatus = NULL"
                          + ", @MAFreigabeStatus = NULL"
                          + ", @FilterClause = @pFilterClause"
                          + ", @UseFreigabeStatusRueckmeldung = @pUseFreigabeStatusRueckmeldung"
                          + ", @IsDebug = @pIsDebug"
                          + ", @Returnvalue = @pReturnvalue ";
                param = new
                    {
                        pConnID = connId
                        ,
                        pJobID = jobId
                        ,
                        pModus = (short)WareneinsatzModeIn
                        ,
                        pMaxEbene = maxEbene
                        ,
                        pMitPps = mitPpsRueck ? 1 : 0
                        ,
                        pMaxAnzahlRueckmeldungen = maxAnzahlRueckmeldungen
                        ,
                        pKumuliert = noDetails ? 1 : 0
                        ,
                        pMitPaletten = mitPaletten ? 1 : 0
                        ,
                        pMitMengen = inOutKombiniert ? 1 : 0
                        ,
                        pFilterClause = sql
                        ,
                        pUseFreigabeStatusRueckmeldung = useFreigabeStatusRueckmeldung ? 1 : 0
                        ,
                        pIsDebug = isDebug ? 1 : 0
                        ,
                        pReturnvalue = 0
                    };

                var connectionTimeout = conn.ConnectionTimeout;

                conn.Execute(execSql, param, tran, 0);
            }
            else
            {
                // Without the combined procedure, the range is resolved here. The code reads the
                // matching charge numbers, then runs the single-charge fill once for each. The
                // bounds are compared with SQL Server string ordering, so under the usual
                // collations "C10" falls between "C1" and "C2".
                string selectSql = "SELECT Charge FROM ELBELORChargen WITH (READUNCOMMITTED) WHERE Mandant=@Mandant AND Artikel=@Artikel AND AuspraegungId=@AuspraegungId AND Charge>=@ChargeVon AND Charge<=@ChargeBis";
                var selectParam = new { Mandant = mandantId, Artikel = artikelnummer, AuspraegungId = auspraegungId, ChargeVon = chargeVon, ChargeBis = chargeBis };

                // Dapper buffers Query results by default, so all charge numbers are read and the
                // reader is closed before the loop runs further commands on the same connection
                // and transaction.
                IEnumerable<string> qRes = conn.Query<string>(selectSql, selectParam, tran);
                foreach (var item in qRes)
                {
                    // jobId is already positive here, so every charge writes into the same job and
                    // the ref argument never changes it. inOutKombiniert is passed as false to
                    // stay on the plain In procedure. Each call builds its own root key, so every
                    // charge becomes the root of its own tree. If no charge matches, the job stays
                    // cleared and empty.
                    FillChargenWareneinsatzIn(conn, tran, mandantId, ref jobId, connId, artikelnummer, auspraegungId, item, mitPpsRueck, maxAnzahlRueckmeldungen,
                        mitPaletten, noDetails, maxEbene, false, useFreigabeStatusRueckmeldung, isDebug);
                }
            }
        }

        /// <summary>
        /// Follows the same flow as the In range fill, with the Out mode and the Out procedures.
        /// Here the filter fragment is built only inside the combined branch, the one place it is
        /// used.
        /// </summary>
        public static void FillChargenWareneinsatzOutVonBis(IDbConnection conn, IDbTransaction tran, 
            short mandantId, ref int jobId, int connId, string artikelnummer, int auspraegungId, string chargeVon, string chargeBis, int maxEbene, bool mitPpsRueck, int maxAnzahlRueckmeldungen,
            bool mitPaletten, bool noDetails, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung, bool isDebug)
        {
            if (jobId <= 0) jobId = GetWareneinsatzJobIdIntern();
            // As in the In variant, clearing comes after jobId is fixed, so the job that gets
            // filled is the job that was emptied.
            ClearWareneinsatz(conn, tran, mandantId, jobId);

            string execSql;
            object param;
            if (inOutKombiniert)
            {
                string sql = $" ELBELORChargen.Mandant = {mandantId}"
                             + " AND ELBELORChargen.Artikel = " + artikelnummer.ToSqlString()
                             + $" AND ELBELORChargen.AuspraegungID = {auspraegungId}";

                sql = sql + (string.Equals(chargeVon, chargeBis)
                    ? " AND ELBELORChargen.Charge = " + chargeVon.ToSqlString()
                    : " AND ELBELORChargen.Charge >= " + chargeVon.ToSqlString() + " AND ELBELORChargen.Charge <= " + chargeBis.ToSqlString());

                execSql = "EXECUTE dbo.abaWareneinsatzFillChargenWareneinsatzInOutVonBis "
                          + " @ConnID = @pConnID"
                          + ", @JobID = @pJobID"
                          + ", @Modus = @pModus"
                          + ", @MaxEbene = @pMaxEbene"
                          + ", @MitPps = @pMitPps"
                          + ", @MaxAnzahlRueckmeldungen = @pMaxAnzahlRueckmeldungen"
                          + ", @Kumuliert = @pKumuliert"
                          + ", @MitPaletten = @pMitPaletten"
                          + ", @MitMengen = @pMitMengen"
                          + ", @FMFreigabeStatus = NULL"
                          + ", @MAFreigabeStatus = NULL"
                          + ", @FilterClause = @pFilterClause"
                          + ", @UseFreigabeStatusRueckmeldung = @pUseFreigabeStatusRueckmeldung"
                          + ", @IsDebug = @pIsDebug"
                          + ", @Returnvalue = @pReturnvalue ";
                // Identical to the In range parameters except pModus. The combined range procedure
                // tells the direction apart only by this value.
                param = new
                    {
                        pConnID = connId
                        ,
                        pJobID = jobId
                        ,
                        pModus = (short)WareneinsatzModeOut
                        ,
                        pMaxEbene = maxEbene
                        ,
                        pMitPps = mitPpsRueck ? 1 : 0
                        ,
                        pMaxAnzahlRueckmeldungen = maxAnzahlRueckmeldungen
                        ,
                        pKumuliert = noDetails ? 1 : 0
                        ,
                        pMitPaletten = mitPaletten ? 1 : 0
                        ,
                        pMitMengen = inOutKombiniert ? 1 : 0
                        ,
                        pFilterClause = sql
                        ,
                        pUseFreigabeStatusRueckmeldung = useFreigabeStatusRueckmeldung ? 1 : 0
                        ,
                        pIsDebug = isDebug ? 1 : 0
                        ,
                        pReturnvalue = 0
                    };

                var connectionTimeout = conn.ConnectionTimeout;

                conn.Execute(execSql, param, tran, 0);
            }
            else
            {
                // The bounds here are bound as parameters rather than put into the SQL text, and
                // both ends are inclusive. Only charges of this Mandant, article and variant are
                // read.
                string selectSql = "SELECT Charge FROM ELBELORChargen WITH (READUNCOMMITTED) WHERE Mandant=@Mandant AND Artikel=@Artikel AND AuspraegungId=@AuspraegungId AND Charge>=@ChargeVon AND Charge<=@ChargeBis";
                var selectParam = new { Mandant = mandantId, Artikel = artikelnummer, AuspraegungId = auspraegungId, ChargeVon = chargeVon, ChargeBis = chargeBis };

                IEnumerable<string> qRes = conn.Query<string>(selectSql, selectParam, tran);
                foreach (var item in qRes)
                {
                    // Each charge runs the single-charge Out fill under the shared jobId, with
                    // inOutKombiniert forced to false so the plain Out procedure is used.
                    FillChargenWareneinsatzOut(conn, tran, mandantId, ref jobId, connId, artikelnummer, auspraegungId, item, mitPpsRueck, maxAnzahlRueckmeldungen,
                        mitPaletten, noDetails, maxEbene, false, useFreigabeStatusRueckmeldung, isDebug);
                }
            }
        }
        #endregion
    }
}
