/*
 * Looks up document sources (Quelle) in ELBELORSammelmappen for a Beleg in three ways: by the
 * article of a position, by the address of the Beleg, or by the article, variant and charge of a
 * position. Each method builds its SQL on the same pattern. Any selection other than AlleDokumente
 * limits the result to one Quelle. Erfassungsart VKBeleg reads the VK tables and any other value
 * reads the EK tables. Only entries whose Applikation is 'Abf' or null count. LetztesDokument
 * sorts newest first, while every other selection sorts oldest first.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.ErwDruck
{
    public class ErwDruckBelegeDocumentData
    {
        /// <summary>
        /// Dokumente aus der Sammelmappe zum Artikel der Belegposition
        /// </summary>
        /// <param name="erfassungsart">Erfassungsart.</param>
        /// <param name="belId">Belegschüssel.</param>
        public static IEnumerable<string> GetEmailBelegPositionDocumentsSammelmappeArtikel(Mandant mandant, Erfassungsart erfassungsart,  int belId, int belPosId, DokumentSelektion selektion)
        {
            // The next line assigns rather than appends, so TOP 1 replaces the plain SELECT and
            // the single row is the first in the chosen order: newest for LetztesDokument, oldest
            // otherwise.
            var sql = "SELECT s.Quelle";
            if (selektion != DokumentSelektion.AlleDokumente)
                sql = "SELECT TOP 1 s.Quelle ";
            if (erfassungsart == Erfassungsart.VKBeleg)
                sql += " FROM KHKVKBelege b WITH(READUNCOMMITTED) INNER JOIN KHKVKBelegePositionen p WITH(READUNCOMMITTED) ON p.Mandant = b.Mandant AND b.BelID = p.BelID";
            else
                sql += " FROM KHKEKBelege b WITH(READUNCOMMITTED) INNER JOIN KHKEKBelegePositionen p WITH(READUNCOMMITTED) ON p.Mandant = b.Mandant AND b.BelID = p.BelID";

            // An entry matches on the article number. A null Schluessel2 lets it match every
            // variant, while a set Schluessel2 must equal the position's AuspraegungID.
            sql += " INNER JOIN ELBELORSammelmappen s WITH(READUNCOMMITTED) ON s.Mandant = p.Mandant AND s.Schluessel = p.Artikelnummer AND ISNULL(s.Schluessel2, p.AuspraegungID) = p.AuspraegungID " +
            "WHERE b.Mandant = @Mandant AND b.BelID = @BelID AND p.BelPosID = @BelPosID AND ISNULL(s.Applikation, 'Abf') = 'Abf' ";

            // s.ID breaks ties between entries with the same Datum, so TOP 1 picks a fixed row.
            if (selektion == DokumentSelektion.LetztesDokument)
                sql += " ORDER BY s.Datum DESC, s.ID DESC";
            else
                sql += " ORDER BY s.Datum ASC, s.ID ASC";

            // The anonymous members Mandant, belId and belPosId are bound to @Mandant, @BelID and
            // @BelPosID by name. Renaming them may break that binding.
            return mandant.MainDevice.QueryString(sql, new { Mandant = mandant.Id, belId, belPosId }, true);
        }

        /// <summary>
        /// Dokumente aus der Sammelmappe zur Adresse des Belegs
        /// </summary>
        /// <param name="erfassungsart">Erfassungsart.</param>
        /// <param name="belId">Belegschüssel.</param>
        public static IEnumerable<string> GetEmailBelegDocumentsSammelmappeAdresse(Mandant mandant, Erfassungsart erfassungsart, int belId, DokumentSelektion selektion)
        {
            var sql = "SELECT s.Quelle";
            if (selektion != DokumentSelektion.AlleDokumente)
                sql = "SELECT TOP 1 s.Quelle ";
            
            // VK Belege are read for VKBeleg and EK Belege for every other Erfassungsart. No
            // position join is needed because the address sits on the Beleg header.
            if (erfassungsart == Erfassungsart.VKBeleg)
                sql += " FROM KHKVKBelege b WITH(READUNCOMMITTED)";
            else
                sql += " FROM KHKEKBelege b WITH(READUNCOMMITTED)";

            // Here Schluessel holds the Beleg's A0AdressNr rather than an article number.
            sql += " INNER JOIN ELBELORSammelmappen s WITH(READUNCOMMITTED) ON s.Mandant = b.Mandant AND s.Schluessel = b.A0AdressNr "+
                   "WHERE b.Mandant = @Mandant AND b.BelID = @BelID AND ISNULL(s.Applikation, 'Abf') = 'Abf' ";

            if (selektion == DokumentSelektion.LetztesDokument)
                sql += " ORDER BY s.Datum DESC";
            else
                sql += " ORDER BY s.Datum ASC";

            return mandant.MainDevice.QueryString(sql, new { Mandant = mandant.Id, belId }, true);
        }

        /// <summary>
        /// Dokumente aus der Sammelmappe zur Charge der Belegposition
        /// </summary>
        /// <param name="erfassungsart">Erfassungsart.</param>
        /// <param name="belId">Belegschüssel.</param>
        public static IEnumerable<string> GetEmailBelegPositionDocumentsSammelmappeChargen(Mandant mandant, Erfassungsart erfassungsart, int belId, int belPosId, string charge, DokumentSelektion selektion)
        {
            var sql = "SELECT s.Quelle";
            if (selektion != DokumentSelektion.AlleDokumente)
                sql = "SELECT TOP 1 s.Quelle ";

            // Besides Mandant, the charge table joins on BelPosID only, so every charge row of the
            // position is included before the @Charge filter narrows it to one.
            if (erfassungsart == Erfassungsart.VKBeleg)
                sql += " FROM KHKVKBelege b WITH(READUNCOMMITTED) INNER JOIN KHKVKBelegePositionen p WITH(READUNCOMMITTED) ON p.Mandant = b.Mandant AND b.BelID = p.BelID INNER JOIN KHKVKBelegePositionenChargen c WITH(READUNCOMMITTED) ON c.Mandant = p.Mandant AND c.BelPosID = p.BelPosId";
            else
                sql += " FROM KHKEKBelege b WITH(READUNCOMMITTED) INNER JOIN KHKEKBelegePositionen p WITH(READUNCOMMITTED) ON p.Mandant = b.Mandant AND b.BelID = p.BelID INNER JOIN KHKEKBelegePositionenChargen c WITH(READUNCOMMITTED) ON c.Mandant = p.Mandant AND c.BelPosID = p.BelPosId";

            // Schluessel is matched against article number, variant and charge joined by '::'; for
            // example, article A100, variant 3 and charge L7 give A100::3::L7.
            sql += " INNER JOIN ELBELORSammelmappen s WITH(READUNCOMMITTED) ON s.Mandant = p.Mandant AND s.Schluessel = p.Artikelnummer + '::' + CAST(p.AuspraegungId as varchar) + '::' + c.Charge " +
                   "WHERE b.Mandant = @Mandant AND b.BelID = @BelID AND p.BelPosID = @BelPosID AND c.Charge = @Charge AND ISNULL(s.Applikation, 'Abf') = 'Abf' ";

            if (selektion == DokumentSelektion.LetztesDokument)
                sql += " ORDER BY s.Datum DESC, s.ID DESC";
            else
                sql += " ORDER BY s.Datum ASC, s.ID ASC";

            return mandant.MainDevice.QueryString(sql, new { Mandant = mandant.Id, belId, belPosId, charge }, true);
        }
    }
}
