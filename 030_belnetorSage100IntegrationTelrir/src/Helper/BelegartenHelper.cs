/*
 * Checks a comma-separated list of Belegart Kennzeichen against the Belegart table chosen by the
 * flags. It returns the valid Kennzeichen joined by commas, or an empty string. ValidateBelegarten
 * tests each distinct entry with its own row lookup and adds extra flag conditions for MDE
 * Belegarten. ValidateBelegartenClause then runs one SELECT over the combined list, and the result
 * is cleared when that SELECT yields no row.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    /// <summary>
    /// Klasse bietet Hilfsmethoden für Belegarten.
    /// </summary>
    public class BelegartenHelper
    {
        #region Methoden
        
        /// <summary>
        /// Prüft die Belegart, ob diese gültig ist.
        /// </summary>
        /// <param name="mandant">Die aktuelle Mandant.</param>
        /// <param name="filterclause">Der zu prüfende Belegarten.</param>
        /// <param name="isEK">Belegart der EK.</param>
        /// <param name="isVK">Belegarten der VK.</param>
        /// <param name="isLager">Belegart der Lagerführung.s.</param>
        /// <param name="isPps">Belegart der Produktion.</param>
        /// <param name="isMde">Belegart der MDE.s.</param>
        /// <returns>Leerer String, wenn keine gültige Belegart gefunden wurde, sonst die gültigen Belegarten</returns>
        public static string ValidateBelegarten(Mandant mandant, string filterclause, 
                                        bool isEK, bool isVK, bool isLager, bool isPps, bool isMde)
        {
            try
            {
                var parTable = "";
                var clause  = "";
                var filterisValid = "";

                // A null or blank filter returns an empty string without touching the database.
                if (string.IsNullOrWhiteSpace(filterclause))
                    return filterisValid;
                if (isVK && !isEK)
                    parTable = "KHKVKBelegarten";
                if (!isVK & isEK)
                    parTable = "KHKEKBelegarten";
                // isMde is checked last, so it overrides the VK or EK table chosen above.
                if (isMde)
                    parTable = "abaMDEBelegarten";

                // Empty entries such as those from ",," are dropped and duplicates are removed.
                // Entries are not trimmed, so " A" and "A" count as different values.
                var inputClauses = filterclause.Split(separator, StringSplitOptions.RemoveEmptyEntries).ToList().Distinct();

                foreach (var inputClause in inputClauses)
                {
                    clause = "Kennzeichen = " + inputClause.ToSqlString();
                    if (isMde)
                    {
                        // Since each condition ends with its own flag, the extra condition is set
                        // by the first of isVK, isEK, isLager and isPps that is true. When none is
                        // true, only the Kennzeichen is tested.
                        if ((isVK || isEK || isLager || isPps) && isVK)
                            clause += " AND ((IstVKBeleg = -1) OR (IstLagerbewegung = -1))";
                        else if ((isEK || isVK || isLager || isPps) && isEK)
                            clause += " AND ((IstEKBeleg = -1) OR (IstLagerbewegung = -1))";
                        else if ((isEK || isVK || isLager || isPps) && isLager)
                            clause += " AND (IstLagerbewegung = -1)";
                        else if ((isEK || isVK || isLager || isPps) && isPps)
                            clause += " AND (IstPps = -1)";
                    }

                    // Valid entries are appended in input order. For example, "A,B,A" with only A
                    // found gives "A".
                    if (mandant.MainDevice.GenericConnection.Lookup.RowExists("Kennzeichen", parTable, clause))
                        filterisValid = string.IsNullOrWhiteSpace(filterisValid) ? inputClause : filterisValid + "," + inputClause;
                }

                if (string.IsNullOrWhiteSpace(filterisValid))
                    return string.Empty;

                // A second check over all entries found so far must return at least one row,
                // otherwise the whole result becomes empty.
                if (!ValidateBelegartenClause(mandant, parTable, filterisValid))
                    filterisValid = string.Empty;

                return filterisValid;
            }
            catch (Exception)
            {
                throw;
            }
        }
        
        #endregion
        
        #region Hilfsmethoden
        
        /// <summary>
        /// Überprüft Belegart, ob die Belegart gültig ist
        /// </summary>
        /// <param name="mandant">Die aktuelle Mandant.</param>
        /// <param name="table">Tabelle für Belegart.</param>
        /// <param name="filterclause">Der zu prüfende Belegarten.</param>
        private static bool ValidateBelegartenClause(Mandant mandant, string table, string filterclause)
        {
            try
            {
                var clause = string.Empty;

                var inputClauses = filterclause.Split(separator, StringSplitOptions.RemoveEmptyEntries).ToList();
                // Each entry is converted with ToSqlString and joined with ", " to form the IN
                // list.
                inputClauses.ForEach(p => clause = string.IsNullOrWhiteSpace(clause) ? p.ToSqlString() : clause + ", " + p.ToSqlString());

                var sqlStatement = "SELECT Kennzeichen, Bezeichnung FROM " + table + " WITH(READUNCOMMITTED) ";
                // Without values the SELECT would read the whole table. The caller only passes a
                // non-empty list, so the IN condition is always added.
                if (!string.IsNullOrWhiteSpace(clause))
                    clause = " Kennzeichen IN(" + clause + ")";
                if (!string.IsNullOrWhiteSpace(clause))
                    sqlStatement += " WHERE " + clause;
                sqlStatement += " ORDER BY AnzeigeIndex";

                using (var reader = mandant.MainDevice.GenericConnection.ExecuteReader(sqlStatement))
                {
                    try
                    {
                        // The result is true only when at least one row can be read. An exception
                        // while reading yields false, while errors from building or executing the
                        // statement are passed on to the caller.
                        if (!reader.HasRows)
                            return false;
                        if(!reader.Read())
                            return false;

                    }
                    catch (Exception)
                    {
                        return false;
                    }
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
        
        #endregion
        
        #region Objektvariablen
        
        /// <summary>
        /// Shared by both methods, so the list is split the same way in the lookup and in the final
        /// check.
        /// </summary>
        private static readonly string[] separator = new [] { "," };
        
        #endregion
    }
}
