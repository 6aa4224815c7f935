/*
 * Static helpers that run parameterized SQL through the mandant's MainDevice to read and maintain
 * provision (Rückstellung) records. They cover lookups, such as the latest booking-entry session,
 * a creditor's address and a provision OP's ID, and existence checks on ledger and provision
 * bookings. They also write new TANs and IDs back onto cost-item rows. Most update methods pick a
 * table variant through GetTableName from the booking-entry or save-mode arguments. The
 * IstAusgebucht updates read the stored SRueckstellungsbetrag and SAufloesungsbetrag columns, so
 * refresh the sums first or the flag reflects stale totals.
 */
using System;

using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;

using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{


    public static class RueckstellHelperData
    {
        /// <summary>
        /// Finds the session for one mandant, type, period, the mandant's configured goods-booking
        /// user, name and calendar day. When several match, it returns the one with the latest
        /// Datum.
        /// </summary>
        public static int GetSitzungsHandle(Mandant man, short sitzungsTyp, string sitzungsName, int periode, DateTime buchungsdatum)
        {
            // The booking date is matched as a half-open day range rather than by equality, so
            // rows with any time of day count. For example, 14:30 becomes midnight, and the range
            // runs up to the next midnight, excluding it.
            string sqlSelect = "SELECT TOP (1) Sitzung"
                + " FROM ELBELORBuchungserfassungSitzungen WITH(Readuncommitted)"
                + " WHERE Mandant = @Mandant AND Typ = @Typ AND Periode = @Periode AND Benutzer = @Benutzer AND Bezeichnung = @Bezeichnung AND Buchungsdatum >= @Buchungsdatum AND Buchungsdatum < DATEADD(day, 1, @Buchungsdatum)"
                + " ORDER BY Datum DESC";

            var parameters = new
            {
                Mandant = man.Id,
                Typ = sitzungsTyp,
                Periode = periode,
                Benutzer = man.PropertyManager.PropertiesAllUsers.BenutzernameBuchungenWarenwirtschaft,
                Bezeichnung = sitzungsName,
                Buchungsdatum = buchungsdatum.Date
            };

            int res = man.MainDevice.ExecuteScalar<int>(sqlSelect, parameters);
            return res;
        }

        /// <summary>
        /// Resolves a creditor account number to its address number, looking only at accounts of
        /// type 'K'.
        /// </summary>
        internal static int GetKreditorAdressNummer(Mandant man, string kreditor)
        {
            // Blank account numbers return 0 without touching the database.
            if (kreditor.IsNullOrEmpty())
                return 0;

            string sqlSelect = "SELECT TOP (1) Adresse"
                + " FROM ELBELORKontokorrent WITH(Readuncommitted)"
                + " WHERE Mandant = @Mandant AND Kto = @Kto AND KtoArt = 'K'";

            var parameters = new
            {
                Mandant = man.Id,
                Kto = kreditor,
            };

            int res = man.MainDevice.ExecuteScalar<int>(sqlSelect, parameters);
            return res;
        }

        internal static bool FibuBuchungExists(Mandant man, int tan)
        {
            string sqlSelect = "SELECT TOP (1) Tan"
                + " FROM ELBELORBuchungserfassung WITH(Readuncommitted)"
                + " WHERE Mandant = @Mandant AND Tan = @Tan";

            var parameters = new
            {
                Mandant = man.Id,
                Tan = tan
            };

            return man.MainDevice.Exists(sqlSelect, parameters);
        }

        /// <summary>
        /// Self-join: it starts from the provision booking(s) carrying this ledger TAN, then looks
        /// for any non-cancelled release booking (IstAufloesung = -1) on the same provision OP.
        /// True means the OP already has a release against it.
        /// </summary>
        internal static bool FibuBuchungMitAufloesungsbuchungen(Mandant man, int tan)
        {
            string sqlSelect = "SELECT rbAufl.ID"
                + " FROM abaZusatzkostenRueckstellungsBuchungen  rb  WITH(Readuncommitted)"
                + " INNER JOIN abaZusatzkostenRueckstellungsBuchungen rbAufl  WITH (ReadUncommitted) ON rbAufl.Mandant = rb.Mandant AND rbAufl.RueckstellungsOpID = rb.RueckstellungsOpID AND rbAufl.IstAufloesung = -1 AND rbAufl.IstStorniert = 0"
                + " WHERE rb.Mandant = @Mandant AND rb.FibuTan = @FibuTan";

            var parameters = new
            {
                Mandant = man.Id,
                FibuTan = tan
            };

            return man.MainDevice.Exists(sqlSelect, parameters);
        }


        /// <summary>
        /// The tan argument is compared with the ID column of the provision-booking table, not with
        /// FibuTan.
        /// </summary>
        internal static bool RueckstellungsBuchungExists(Mandant man, int tan, bool auchStornierte)
        {
            string sqlSelect = "SELECT TOP (1) ID"
                + " FROM abaZusatzkostenRueckstellungsBuchungen WITH(Readuncommitted)"
                + " WHERE Mandant = @Mandant AND ID = @ID";

            // Flags in these tables use -1 for set and 0 for unset, so without auchStornierte only
            // live bookings count.
            if (!auchStornierte)
                sqlSelect += " AND IstStorniert = 0";

            var parameters = new
            {
                Mandant = man.Id,
                ID = tan
            };

            return man.MainDevice.Exists(sqlSelect, parameters);
        }

        internal static bool RueckstellungsBuchungStorniert(Mandant man, int tan)
        {
            string sqlSelect = "SELECT TOP (1) ID"
                + " FROM abaZusatzkostenRueckstellungsBuchungen WITH(Readuncommitted)"
                + " WHERE Mandant = @Mandant AND ID = @ID AND IstStorniert = -1";

            var parameters = new
            {
                Mandant = man.Id,
                ID = tan
            };

            return man.MainDevice.Exists(sqlSelect, parameters);
        }

        /// <summary>
        /// Returns the ID of the provision OP for this creditor and OP number. auchAusgebuchte =
        /// false limits the search to OPs still open (IstAusgebucht = 0).
        /// </summary>
        internal static int LookupRueckstellungsOp(Mandant man, string kreditor, string rueckstellungsOp, bool auchAusgebuchte)
        {
            string sqlSelect = "SELECT TOP (1) ID"
                + " FROM abaZusatzkostenRueckstellungen WITH(Readuncommitted)"
                + " WHERE Mandant = @Mandant AND Kreditor = @Kreditor AND RueckstellungsOP = @RueckstellungsOP";

            if (!auchAusgebuchte)
                sqlSelect += " AND IstAusgebucht = 0";

            var parameters = new
            {
                Mandant = man.Id,
                Kreditor = kreditor,
                RueckstellungsOP = rueckstellungsOp
            };

            int id = man.MainDevice.ExecuteScalar<int>(sqlSelect, parameters);
            return id;
        }

        /// <summary>
        /// Writes the new ledger TAN onto one cost item of a document. The table is chosen from the
        /// entry type and save mode, and the row is identified by mandant, document ID and item ID.
        /// </summary>
        public static void UpdateBelegZusatzkostenRueckstellungTan(Mandant man, int belId, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode, int zkItemId, int fibuTanNeu)
        {
            string tableName = ZusatzkostenItemData.GetTableName(erfassungsart, saveMode);

            string sqlUpdate = "UPDATE " + tableName
                              + " SET FibuTan = @FibuTan"
                              + " WHERE Mandant = @Mandant AND BelId = @BelId AND ID = @ZkItemId";

            var parameters = new
            {
                Mandant = man.Id,
                BelId = belId,
                ZkItemId = zkItemId,
                FibuTan = fibuTanNeu
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }

        /// <summary>
        /// Same row addressing as the TAN update, but links the cost item to a provision OP by its
        /// ID.
        /// </summary>
        public static void UpdateBelegZusatzkostenRueckstellungId(Mandant man, int belId, Erfassungsart erfassungsart, ZkEnum.SaveMode saveMode, int zkItemId, int rueckstellungIdNeu)
        {
            string tableName = ZusatzkostenItemData.GetTableName(erfassungsart, saveMode);

            string sqlUpdate = "UPDATE " + tableName
                              + " SET RueckstellungID = @RueckstellungID"
                              + " WHERE Mandant = @Mandant AND BelId = @BelId AND ID = @ZkItemId";

            var parameters = new
            {
                Mandant = man.Id,
                BelId = belId,
                ZkItemId = zkItemId,
                RueckstellungID = rueckstellungIdNeu
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }



        /// <summary>
        /// Recomputes both totals of one provision OP from its bookings, ignoring cancelled ones.
        /// ISNULL(SUM) yields 0 for an OP without bookings. Example: provisions of 200, a release
        /// of 50 and a cancelled release of 30 give 200 and 50.
        /// </summary>
        public static void UpdateZusatzkostenRueckstellungOpSumme(Mandant man, int id, bool istBuchungserfassung)
        {
            string tableNameR = ZusatzkostenRueckstellungenData.GetTableName(istBuchungserfassung);
            string tableNameRB = ZusatzkostenRueckstellungsBuchungenData.GetTableName(istBuchungserfassung);

            string sqlUpdate = "UPDATE " + tableNameR
                              + " SET Aenderungsdatum = GETDATE()"
                              + " , SRueckstellungsbetrag = (SELECT ISNULL(SUM(rb.Buchungsbetrag), 0) AS Sum1 FROM " + tableNameRB + "  rb  WITH (ReadUncommitted)   WHERE rb.RueckstellungsOpID = r.ID AND rb.IstRueckstellung = -1 AND rb.IstStorniert = 0 )"
                              + " , SAufloesungsbetrag = (SELECT ISNULL(SUM(rb.Buchungsbetrag), 0) AS Sum1 FROM " + tableNameRB + "  rb  WITH (ReadUncommitted)   WHERE rb.RueckstellungsOpID = r.ID AND rb.IstAufloesung = -1 AND rb.IstStorniert = 0 )"
                              + " FROM " + tableNameR + "  r WHERE r.ID = @ID";

            // Vereinfachung das UPDATE auszuführen falls auch die summierten Sums sich geändert haben
            sqlUpdate += " AND ( "
									+ "	((SELECT ISNULL(SUM(rb.Buchungsbetrag), 0) AS Sum1 "
									+ "	  FROM " + tableNameRB + "  rb  WITH (ReadUncommitted) "
									+ "	  WHERE rb.RueckstellungsOpID = r.ID AND rb.IstRueckstellung = -1 AND rb.IstStorniert = 0 "
									+ "	  ) <> ISNULL(r.SRueckstellungsbetrag, 0)) "
									+ "		OR "
									+ "	((SELECT ISNULL(SUM(rb.Buchungsbetrag), 0) AS Sum1 "
									+ "	  FROM " + tableNameRB + "  rb  WITH (ReadUncommitted) "
									+ "	  WHERE rb.RueckstellungsOpID = r.ID AND rb.IstAufloesung = -1 AND rb.IstStorniert = 0 "
									+ "	  ) <> ISNULL(r.SAufloesungsbetrag, 0)) "
									+ ")";

            var parameters = new
            {
                ID = id
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }


        /// <summary>
        /// Incremental variant: it adds the amount to one stored total instead of re-summing all
        /// bookings. istRueckstellung selects the provision total and istAufloesung the release
        /// total.
        /// </summary>
        public static void UpdateZusatzkostenRueckstellungOpSumme(Mandant man, int id, decimal betrag, bool istRueckstellung, bool istAufloesung, bool istStorniert, bool istBuchungserfassung)
        {
            string tableName = ZusatzkostenRueckstellungenData.GetTableName(istBuchungserfassung);


            // einfaches Update anstatt tatsächlich alle Summen neu zu berechnen
            if (istStorniert)
                betrag *= -1;

            string sqlUpdate = "UPDATE " + tableName;
            if (istRueckstellung)
                sqlUpdate += " SET SRueckstellungsbetrag = ISNULL(SRueckstellungsbetrag, 0) + @Betrag";

            if (istAufloesung)
                sqlUpdate += " SET SAufloesungsbetrag = ISNULL(SAufloesungsbetrag, 0) + @Betrag";

            sqlUpdate += "  , Aenderungsdatum = GETDATE() WHERE ID = @ID";


            var parameters = new
            {
                ID = id,
                Betrag = betrag
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }


        /// <summary>
        /// Derives IstAusgebucht from the stored totals. The OP stays open (0) only while
        /// provisions exceed releases, so 100 against 40 gives 0, and 100 against 100 gives -1.
        /// </summary>
        public static void UpdateZusatzkostenRueckstellungOpIstAusgebucht(Mandant man, int id, bool istBuchungserfassung)
        {
            string tableName = ZusatzkostenRueckstellungenData.GetTableName(istBuchungserfassung);

            string sqlUpdate = "UPDATE " + tableName
                              + " SET IstAusgebucht = CASE WHEN (ISNULL(SRueckstellungsbetrag, 0) > ISNULL(SAufloesungsbetrag, 0)) THEN 0 ELSE -1 END"
                              + " , Aenderungsdatum = GETDATE()"
                              + " WHERE ID = @ID";

            // Vereinfachung da komplettes UPDATE ausgeführt wird, wenn sich irgendwelche Summen ändern ohne zu prüfen ob IstAusgebucht sich tatsächlich ändert
            sqlUpdate += " AND ("
                            + "  ((IstAusgebucht = -1) AND (ISNULL(SRueckstellungsbetrag, 0) > ISNULL(SAufloesungsbetrag, 0))) OR "
                            + "  ((IstAusgebucht = 0) AND NOT(ISNULL(SRueckstellungsbetrag, 0) > ISNULL(SAufloesungsbetrag, 0))) "
                            + ")";

            var parameters = new
            {
                ID = id
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }

        /// <summary>
        /// Sets the flag explicitly instead of deriving it from the totals.
        /// </summary>
        public static void UpdateZusatzkostenRueckstellungOpIstAusgebucht(Mandant man, int id, bool istAusgebucht, bool istBuchungserfassung)
        {
            string tableName = ZusatzkostenRueckstellungenData.GetTableName(istBuchungserfassung);

            string sqlUpdate = "UPDATE " + tableName;

            if (istAusgebucht)
                sqlUpdate += " SET IstAusgebucht = -1";
            else
                sqlUpdate += " SET IstAusgebucht = 0";

            sqlUpdate += " , Aenderungsdatum = GETDATE() WHERE ID = @ID";

            // Matching only the opposite current value makes repeated calls no-ops that leave
            // Aenderungsdatum alone.
            if (istAusgebucht)
                sqlUpdate += " AND IstAusgebucht = 0";
            else
                sqlUpdate += " AND IstAusgebucht = -1";


            var parameters = new
            {
                ID = id,
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }


        /// <summary>
        /// Stores new TANs on one provision booking. The BuchungserfassungTan column is set only
        /// for the booking-entry table variant. Otherwise its parameter is passed but not
        /// referenced.
        /// </summary>
        public static void UpdateRueckstellungsBuchungFibuTan(Mandant man, int id, int fibuTanNeu, int buchungserfassungTanNeu, bool istBuchungserfassung)
        {
            string tableName = ZusatzkostenRueckstellungsBuchungenData.GetTableName(istBuchungserfassung);

            string sqlUpdate = "UPDATE " + tableName
                              + " SET FibuTan = @FibuTan";

            if (istBuchungserfassung)
                sqlUpdate += " , BuchungserfassungTan = @BuchungserfassungTan";

            sqlUpdate += " WHERE ID = @ID";

            var parameters = new
            {
                ID = id,
                FibuTan = fibuTanNeu,
                BuchungserfassungTan = buchungserfassungTanNeu
            };

            man.MainDevice.Execute(sqlUpdate, parameters);
        }


    }
}
