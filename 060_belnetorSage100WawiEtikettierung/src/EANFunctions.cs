/*
 * Manages EAN-13 numbers of articles for a client. It derives the number range from the company
 * number in client properties, finds the next free number across the EAN-bearing tables, computes
 * the check digit, and writes or clears EANs. GetNextFreeEAN calls CheckFieldExists to decide
 * which optional article columns join its query, then EANCreateComplete, and signals an exhausted
 * range with the resource text ErrNummernkreisEnde, which EANNummernkreisIsFull recognises.
 * WriteEAN and DeleteEAN also mirror the variant EAN into an article column named by property
 * 250200313. Database failures are logged and turned into an empty string, false or 0.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Linq;
using System.Text;
using static belnetor.Sage100.Wawi.Etikettierung.Constants;

namespace belnetor.Sage100.Wawi.Etikettierung
{
    public static class EANFunctions
    {

		#region EAN Lesen
		#region Nummernbereich

		/// <summary>
		/// The company number is the prefix from property 250200301 followed by the value of
		/// property 250200302; it is the fixed start of every number in the range.
		/// </summary>
		public static string EANBetriebsnummer(Mandant mandant)
        {
            string prefixEan = ConversionHelper.ToString(mandant.PropertyManager.GetValue(250200301));
            string centralEan = ConversionHelper.ToString(mandant.PropertyManager.GetValue(250200302));
            return prefixEan + centralEan;
        }

        /// <summary>
        /// Pads the company number with zeros to 13 characters, so "4012345" gives "4012345000000".
        /// A company number longer than 13 characters makes the string constructor throw.
        /// </summary>
        public static string EANNummernbereichMin(Mandant mandant)
        {
            string value = EANBetriebsnummer(mandant);
            return value + (new string('0', EAN13_LAENGE - value.Length));
        }

        /// <summary>
        /// Applies the same padding with nines, so "4012345" gives "4012345999999", the upper bound
        /// of the range.
        /// </summary>
        public static string EANNummernbereichMax(Mandant mandant)
        {
            string value = EANBetriebsnummer(mandant);
            return value + (new string('9', EAN13_LAENGE - value.Length));
        }
		#endregion Nummernbereich

		/// <summary>
		/// Reads the stored EAN of one variant from the variants table; a failing lookup is logged
		/// and gives an empty string.
		/// </summary>
		public static string EANNummer(Mandant mandant, string artikelnummer, int auspraegungId)
        {
            TraceLog.LogVerbose("BEGIN EANFunctions.GetEANNummer");
            try
            {
                string sql = string.Format("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungId = {2}",
                             mandant.Id, SqlStrings.ToSqlString(artikelnummer), auspraegungId);
                return (mandant.MainDevice.Lookup.GetString("EANNummer", Constants.TBL_ARTIKEL_VARIANTEN, sql));
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Returns the next unused EAN of the range, the resource text ErrNummernkreisEnde when
        /// none is left or the candidate is taken, or an empty string after an error. The query
        /// takes the highest 12-digit body (the EAN without its check digit) of all 13-character
        /// numeric EANs of this client within the range. It searches the variants table, the extra
        /// EAN table and whichever optional article columns exist. For example, a highest body of
        /// "401234500041" gives "401234500042" plus its check digit.
        /// </summary>
        public static string GetNextFreeEAN(Mandant mandant)
        {
            TraceLog.LogVerbose("BEGIN EANFunctions.GetNextFreeEAN");
            try
            {
                string eanRet = string.Empty;
                string eanComplete = string.Empty;

                StringBuilder sqlQuery = new StringBuilder();
                sqlQuery.Append("SELECT Max(LEFT(EANNummer, LEN(EANNummer) - 1)) AS EANNummer FROM");
                // Null EANs pass the numeric filter and are replaced by twelve zeros, which the
                // 13-character filter below then discards.
                sqlQuery.Append(" (SELECT Mandant, EANNummer = (CASE ISNULL(EANNummer, '') WHEN '' THEN '000000000000' ELSE EANNummer END)");
                sqlQuery.Append("    FROM (SELECT EANNummer, Mandant");
                sqlQuery.Append("            FROM ELBELORArtikelVarianten WITH (Readuncommitted)");
                sqlQuery.Append("            WHERE(IsNumeric(ISNULL(EANNummer, 0)) = 1)");
                // The optional article columns join the union only when they exist in the article
                // table, so the query also runs on databases without them.
                if (EANFunctions.CheckFieldExists(mandant, Constants.COLUMN_EAN_PALETTE, Constants.TBL_ARTIKEL))
                {
                    sqlQuery.Append("          UNION ALL");
                    sqlQuery.Append("          SELECT " + Constants.COLUMN_EAN_PALETTE + " AS EANNummer, Mandant");
                    sqlQuery.Append("            FROM ELBELORArtikel WITH (Readuncommitted)");
                    sqlQuery.Append("            WHERE(IsNumeric(ISNULL(" + Constants.COLUMN_EAN_PALETTE + ", 0)) = 1)");;
                }
                if (EANFunctions.CheckFieldExists(mandant, Constants.COLUMN_EAN_HANDELSEINHEIT, Constants.TBL_ARTIKEL))
                {
                    sqlQuery.Append("          UNION ALL");
                    sqlQuery.Append("          SELECT " + Constants.COLUMN_EAN_HANDELSEINHEIT + " AS EANNummer, Mandant");
                    sqlQuery.Append("            FROM ELBELORArtikel WITH (Readuncommitted)");
                    sqlQuery.Append("            WHERE(IsNumeric(ISNULL(" + Constants.COLUMN_EAN_HANDELSEINHEIT + ", 0)) = 1)");
                }
                if (EANFunctions.CheckFieldExists(mandant, Constants.COLUMN_EAN_VERBRAUCHEREINHEIT, Constants.TBL_ARTIKEL))
                {
                    sqlQuery.Append("          UNION ALL");
                    sqlQuery.Append("          SELECT " + Constants.COLUMN_EAN_VERBRAUCHEREINHEIT + " AS EANNummer, Mandant");
                    sqlQuery.Append("            FROM ELBELORArtikel WITH (Readuncommitted)");
                    sqlQuery.Append("            WHERE(IsNumeric(ISNULL(" + Constants.COLUMN_EAN_VERBRAUCHEREINHEIT + ", 0)) = 1)");
                }
                sqlQuery.Append("          UNION ALL");
                sqlQuery.Append("          SELECT EANNummer, Mandant");
                sqlQuery.Append("            FROM abaArtikelEAN WITH (Readuncommitted)");
                sqlQuery.Append("            WHERE(IsNumeric(ISNULL(EANNummer, 0)) = 1)");
                sqlQuery.Append(") tEan) tEANs");

                sqlQuery.AppendFormat(" WHERE (Mandant = {0})", mandant.Id.ToString());
                // Only full 13-character numbers count, and their 12-digit body must lie between
                // the bodies of EANNummernbereichMin and EANNummernbereichMax, compared as
                // strings.
                sqlQuery.AppendFormat("  AND (LEN(EANNummer) = {0})", Constants.EAN13_LAENGE);
                sqlQuery.AppendFormat("  AND (LEFT(EANNummer, LEN(EANNummer) - 1) >= {0})", SqlStrings.ToSqlString(EANNummernbereichMin(mandant).Left(12)));
                sqlQuery.AppendFormat("  AND (LEFT(EANNummer, LEN(EANNummer) - 1) <= {0})", SqlStrings.ToSqlString(EANNummernbereichMax(mandant).Left(12)));
                using (IGenericReader genericReader = mandant.MainDevice.GenericConnection.ExecuteReader(sqlQuery.ToString()))
                {
                    if (genericReader.HasRows)
                    {
                        while (genericReader.Read())
                        {
                            // MAX yields one row. A blank maximum means no EAN exists in the range
                            // yet, so the bare company number is used; EANCreateComplete then pads
                            // it with zeros, making the first number the range minimum.
                            if (!string.IsNullOrWhiteSpace(genericReader.GetString("EANNummer")))
                            {
                                eanRet = genericReader.GetString("EANNummer");
                                // Incrementing through double is exact for 12 digits, and PadLeft
                                // restores the leading zeros lost in the conversion. For example,
                                // "000000000099" becomes "100" and is padded back to
                                // "000000000100".
                                eanRet = Convert.ToString(Convert.ToDouble(eanRet) + 1d).PadLeft(eanRet.Length, '0');
                            }
                            else
                                eanRet = EANBetriebsnummer(mandant);
                        }
                    }
                }
                // A body past the range maximum means the range is used up, for example
                // "401234600000" against "401234599999".
                if (string.CompareOrdinal(eanRet, EANNummernbereichMax(mandant).Left(12)) > 0)
                    return Properties.Resources.ErrNummernkreisEnde;
                eanComplete = EANFunctions.EANCreateComplete(eanRet);
                string sql = string.Format("(Mandant = {0}) AND (EANNummer = {1})", mandant.Id, SqlStrings.ToSqlString(eanComplete));
                // A candidate whose complete EAN already exists in the variants or extra EAN table
                // is reported the same way as a full range, so callers cannot tell the two cases
                // apart.
                if(mandant.MainDevice.Lookup.RowExists("EANNummer", Constants.TBL_ARTIKEL_VARIANTEN + " WITH (ReadUnCommitted)", sql))
                    return Properties.Resources.ErrNummernkreisEnde;
                if(mandant.MainDevice.Lookup.RowExists("EANNummer", "abaArtikelEAN WITH (ReadUnCommitted)", sql))
                    return Properties.Resources.ErrNummernkreisEnde;
                return eanComplete;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Builds a complete EAN-13 from value. Non-digits are dropped, the remaining digits are
        /// padded right with zeros or cut to 12, and the check digit is appended. Digits at odd
        /// indexes (1, 3, ..., 11) are weighted 3 and those at even indexes 1; the check digit tops
        /// the sum up to the next multiple of ten. For example, "123456789012" gives 3 * 22 + 26 =
        /// 92, check digit 8, result "1234567890128".
        /// </summary>
        public static string EANCreateComplete(string value)
        {
            int length;
            string onlyNumbers = string.Empty;
            string eanRet = string.Empty;
            
            length = 0;
            while (length < value.Length)
            {
                if (Char.IsDigit(value[length]))
                    onlyNumbers += value[length].ToString();
                length += 1;
            }

            // Padding guarantees twelve characters, so the fixed indexes 0 to 11 below stay valid
            // even for an empty or digit-free value.
            eanRet = onlyNumbers + "000000000000";
            eanRet = eanRet.Left(12);
            //Kontrollziffer berechnen
            int temp1, temp2, temp3, temp4, roundetNumber;
            char[] chars = eanRet.ToCharArray();
            temp1 = Convert.ToInt32(chars[1].ToString()) + Convert.ToInt32(chars[3].ToString()) + Convert.ToInt32(chars[5].ToString());
            temp1 = temp1 + Convert.ToInt32(chars[7].ToString()) + Convert.ToInt32(chars[9].ToString()) + Convert.ToInt32(chars[11].ToString());
            temp1 = temp1 * 3;
            temp2 = Convert.ToInt32(chars[0].ToString()) + Convert.ToInt32(chars[2].ToString()) + Convert.ToInt32(chars[4].ToString());
            temp2 = temp2 + Convert.ToInt32(chars[6].ToString()) + Convert.ToInt32(chars[8].ToString()) + Convert.ToInt32(chars[10].ToString());
            temp3 = temp1 + temp2;
            // DivRem returns the quotient, so temp4 is the sum rounded down to tens. For a sum of
            // 92 that is 90, and the check digit is 10 - 2 = 8.
            roundetNumber = Math.DivRem(temp3, 10, out _);
            temp4 = roundetNumber * 10;
            roundetNumber = (10 - (temp3 - temp4));
            // A sum already divisible by ten, such as 90, gives 10 here, which becomes check digit
            // 0.
            if (roundetNumber == 10) roundetNumber = 0;
            eanRet = eanRet + Convert.ToString(roundetNumber);
            
            //Vollständige EAN zurückgeben
            return eanRet;
        }

		/// <summary>
		/// Tells whether table has a column named field by looking both names up in the sysobjects
		/// and syscolumns catalog views. A failing query is logged and reported as false, which
		/// callers treat like a missing column.
		/// </summary>
		public static bool CheckFieldExists(Mandant mandant, string field, string table)
		{
			TraceLog.LogVerbose("BEGIN EANFunctions.CheckFieldExists");
			try
			{
				StringBuilder sqlQuery = new StringBuilder();
				sqlQuery.Append("SELECT dbo.sysobjects.name AS Name, dbo.syscolumns.name AS ColumnName");
				sqlQuery.Append(" FROM dbo.syscolumns INNER JOIN dbo.sysobjects");
				sqlQuery.Append(" ON dbo.syscolumns.id = dbo.sysobjects.id");
				sqlQuery.AppendFormat(" WHERE (dbo.sysobjects.name = {0}) AND (dbo.syscolumns.name = {1})", SqlStrings.ToSqlString(table), SqlStrings.ToSqlString(field));

				using (IGenericReader genericReader = mandant.MainDevice.GenericConnection.ExecuteReader(sqlQuery.ToString()))
				{
					if (genericReader.HasRows)
						return true;
					else
						return false;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				return false;
			}
		}
		#endregion EAN Lesen

		#region EAN Schreiben

		/// <summary>
		/// Reports whether ean is in use by this client in the variants table or the extra EAN
		/// table. UNION removes duplicates and both branches select the same value, so the grouped
		/// result has at most one row. The returned record count is therefore 1 when found and 0
		/// otherwise; the count column itself is not read. Errors give 0.
		/// </summary>
		public static int CountEAN(Mandant mandant, string ean)
		{
			TraceLog.LogVerbose("BEGIN EANFunctions.CountEAN");
			try
			{
				StringBuilder sqlQuery = new StringBuilder();
				sqlQuery.AppendFormat("SELECT Count(SubQuery.{0}) AS AnzahlEANNummer, SubQuery.EANNummer FROM", Constants.COLUMN_EAN_DEFAULT);
				sqlQuery.AppendFormat(" (SELECT ELBELORArtikelVarianten.{0} FROM {1} WITH (ReadUnCommitted)",
					Constants.COLUMN_EAN_DEFAULT, Constants.TBL_ARTIKEL_VARIANTEN);
				sqlQuery.AppendFormat("    WHERE Mandant = {0}", mandant.Id.ToString());
				sqlQuery.AppendFormat("     AND {0} = {1}", Constants.COLUMN_EAN_DEFAULT, SqlStrings.ToSqlString(ean));
				sqlQuery.Append(" UNION");
				sqlQuery.AppendFormat(" SELECT abaArtikelEAN.{0} FROM {1} WITH (ReadUnCommitted)",
					Constants.COLUMN_EAN_DEFAULT, Constants.TBL_ABA_ARTIKEL_EAN);
				sqlQuery.AppendFormat("    WHERE Mandant = {0}", mandant.Id.ToString());
				sqlQuery.AppendFormat("     AND {0} = {1}", Constants.COLUMN_EAN_DEFAULT, SqlStrings.ToSqlString(ean));
				sqlQuery.Append(" ) AS SubQuery");
				sqlQuery.AppendFormat(" GROUP BY SubQuery.{0}", Constants.COLUMN_EAN_DEFAULT);

				using (IGenericRecordset genericReader = mandant.MainDevice.GenericConnection.OpenRecordset(sqlQuery.ToString(), true))
				{
					// The recordset is empty when both BOF and EOF are set.
					if (!genericReader.BOF || !genericReader.EOF)
						return genericReader.RecordCount;
					else
						return 0;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				return 0;
			}
		}

        /// <summary>
        /// Writes ean into field of the row for artikelnummer, only while that field is still
        /// blank, so an existing EAN is never overwritten. For the variant EAN column it also
        /// copies ean into the article column named by property 250200313. That copy happens only
        /// if the column is configured, is not "&lt;keine&gt;", exists and is still empty. Returns
        /// the summed affected rows; no matching row or an error gives 0.
        /// </summary>
        public static int WriteEAN(Mandant mandant, string artikelnummer, string ean, int auspraegungId = 0, string table = Constants.TBL_ARTIKEL_VARIANTEN, string field = Constants.COLUMN_EAN_DEFAULT)
        {
            TraceLog.LogVerbose("BEGIN EANFunctions.WriteEAN");
            try
            {
                int affectedRows = 0;
                string sql = string.Empty;
                string eanOld = string.Empty;
                string fieldElbelorArtikel = ConversionHelper.ToString(mandant.PropertyManager.GetValue(250200313, string.Empty));
                string wherePart = string.Format(" Mandant = {0} AND Artikelnummer = {1}", mandant.Id, SqlStrings.ToSqlString(artikelnummer));

                // Only the variant EAN column is matched per AuspraegungID; for any other field
                // the row is selected by client and article number alone.
                if (field == Constants.COLUMN_EAN_DEFAULT)
                    wherePart += string.Format(" AND AuspraegungID = {0}", auspraegungId);

                // Without a matching row there is nothing to update and 0 is returned, the same
                // result as for an already filled field.
                if (!mandant.MainDevice.Lookup.RowExists(field, table, wherePart))
                    return 0;

                 eanOld = mandant.MainDevice.Lookup.GetString(field, table, wherePart);

                // nur die Eans aktualisieren die noch nicht vorhanden sind
                if (string.IsNullOrWhiteSpace(eanOld))
                {
                    // EAN eintragen
                    sql = string.Format("UPDATE {0} SET {1} = {2} WHERE Mandant = {3} AND Artikelnummer = {4}", 
                        table, field, SqlStrings.ToSqlString(ean), mandant.Id, SqlStrings.ToSqlString(artikelnummer));
                    if(field == Constants.COLUMN_EAN_DEFAULT)
                        sql += string.Format("  AND AuspraegungID = {0}", auspraegungId);
                    
                    affectedRows += mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString());

                    //alte EAN nicht ueberschreiben
                    if (!string.IsNullOrWhiteSpace(eanOld) && auspraegungId == 0)
                    {                
                        // Fall, alte EAN ist noch vorhanden und neue EAN ist Hauptartikel-EAN
                        // alte EAN unter abaArtikelEAN speichern
                        if (EANFunctions.CheckFieldExists(mandant, field, Constants.TBL_ABA_ARTIKEL_EAN))
                        {
                            sql = string.Format("INSERT INTO {0}(Mandant, Artikel, AuspraegungId, {1}) VALUES({2}, {3}, {4}, {5})", 
                                Constants.TBL_ABA_ARTIKEL_EAN, field, mandant.Id, SqlStrings.ToSqlString(artikelnummer), auspraegungId, SqlStrings.ToSqlString(ean));
                            affectedRows += mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString());
                        }
                    }

                    // Fall, Hauptartikel-EAN ELBELORArtikelVarianten.EANNummer wurde nicht über die LetzteGeändertEAN-Auflistung ausgewählt
                    if (field == Constants.COLUMN_EAN_DEFAULT)
                    {
                        // wenn im Artikel eine Emptfangs-EAN angegeben ist
                        if (!string.IsNullOrWhiteSpace(fieldElbelorArtikel))
                        {
                            // Empfangs-EAN ungleich <keine>
                            if (fieldElbelorArtikel != Constants.COLUMN_EAN_KEINE)
                            {
                                // und das Feld existiert in der Tabelle ELBELORArtikel
                                if (EANFunctions.CheckFieldExists(mandant, fieldElbelorArtikel, Constants.TBL_ARTIKEL))
                                {
                                    // EAN eintragen wenn das Feld im Artikelstamm leer ist
                                    // nichts überschreiben!
                                    sql = string.Format("UPDATE {0} SET {1} = {2} WHERE Mandant = {3} AND Artikelnummer = {4} AND ISNULL({5}, '') = ''",
                                        Constants.TBL_ARTIKEL, fieldElbelorArtikel, SqlStrings.ToSqlString(ean), mandant.Id, SqlStrings.ToSqlString(artikelnummer), fieldElbelorArtikel);
                                    affectedRows += mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString());
                                }
                            }
                        }
                    }
                }

                return affectedRows;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return 0;
            }
        }

        /// <summary>
        /// Clears ean from field only when the stored value equals ean. In the extra EAN table the
        /// whole row is deleted; in other tables the field is set to NULL. artikelColumn lets the
        /// caller name the column holding the article number. For the variant EAN column, the
        /// article column from property 250200313 is cleared as well, whatever it currently holds.
        /// Returns the summed affected rows; errors give 0.
        /// </summary>
        public static int DeleteEAN(Mandant mandant, string artikelColumn, string artikelnummer, string ean, int auspraegungId = 0, string table = Constants.TBL_ARTIKEL_VARIANTEN, string field = Constants.COLUMN_EAN_DEFAULT)
        {
            TraceLog.LogVerbose("BEGIN EANFunctions.DeleteEAN");
            try
            {
                int affectedRows = 0;
                string sql = string.Empty;
                string wherePart = string.Empty;
                string fieldElbelorArtikel = ConversionHelper.ToString(mandant.PropertyManager.GetValue(250200313, string.Empty));
                
                wherePart = string.Format("Mandant = {0} AND {1} = {2} AND {3} = {4}", 
                                          mandant.Id, 
                                          artikelColumn, 
                                          SqlStrings.ToSqlString(artikelnummer), 
                                          field,
                                          SqlStrings.ToSqlString(ean));
                if (field == Constants.COLUMN_EAN_DEFAULT)
                    wherePart += string.Format("  AND AuspraegungID = {0}", auspraegungId);
                
                // EAN Feld ungleich Null 
                if (!string.IsNullOrWhiteSpace(ConversionHelper.ToString( mandant.MainDevice.Lookup.GetValue(field, table, wherePart))))
                {
                    // uebergebenes Feld leeren, falls vorhanden
                    if (EANFunctions.CheckFieldExists(mandant, field, table))
                    {
                        if(table != Constants.TBL_ABA_ARTIKEL_EAN)
                            sql = "UPDATE " + table + " SET " + field + " = NULL WHERE " + wherePart;        
                        else
                            sql = "DELETE FROM " + table + " WHERE " + wherePart;        

                        affectedRows += mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString());
                    }
                    
                    // Fall, Hauptartikel-EAN ELBELORArtikelVarianten.EANNummer wurde nicht über die LetzteGeändertEAN-Auflistung ausgewählt
                    if (field == Constants.COLUMN_EAN_DEFAULT)
                    {
                        //Feld aus Artikelstamm Loeschen
                        // wenn im Artikel eine Emptfangs-EAN angegeben ist
                        if (!string.IsNullOrWhiteSpace(fieldElbelorArtikel))
                        {
                            // Empfangs-EAN ungleich <keine>
                            if (fieldElbelorArtikel != Constants.COLUMN_EAN_KEINE)
                            {
                                // und das Feld existiert in der Tabelle ELBELORArtikel
                                if (EANFunctions.CheckFieldExists(mandant, fieldElbelorArtikel, Constants.TBL_ARTIKEL))
                                {
                                    sql = string.Format("UPDATE {0} SET {1} = NULL WHERE Mandant = {2} AND Artikelnummer = {3}",
                                         Constants.TBL_ARTIKEL, fieldElbelorArtikel, mandant.Id, SqlStrings.ToSqlString(artikelnummer));
                                    affectedRows += mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString());
                                }
                            }
                        }
                    }
                }

                return affectedRows;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return 0;
            }
        }

        /// <summary>
        /// Returns true only for the exact resource text that GetNextFreeEAN returns when the range
        /// is exhausted or its candidate is taken. An empty string from a failed call gives false.
        /// </summary>
        public static bool EANNummernkreisIsFull(string eannummer)
        {
            if (eannummer == Properties.Resources.ErrNummernkreisEnde)
                return true;
            else
                return false;
        }

        #endregion EAN Schreiben
    }
}
