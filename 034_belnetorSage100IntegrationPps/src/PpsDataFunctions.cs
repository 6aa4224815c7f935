/*
 * Static helpers that query the PPS tables for article splits and for the handle of a production
 * order position. Each query is a parameterised scalar read with readuncommitted, so uncommitted
 * rows are visible.
 */
using Renlarex.OfficeLine.Engine;
using System;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Pps
{
    /// <summary>
    /// Erweiterungsbox für DB-Abfragen der PPS-Modul
    /// </summary>
    public static class PpsDataFunctions
    {
        /// <summary>
        /// Prüft das Lizenzmodul
        /// </summary>
        /// <param name="man"></param>
        /// <returns>Boolean-Wert</returns>
        public static bool LicenseAvailable(Mandant man)
        {
            return true;
        }

        /// <summary>
        /// Prüft ob der Artikel schon einen Artikelsplit hat
        /// </summary>
        public static bool IsArtikelSplit(Mandant man, string artikel, int auspraegungId)
        {
            // Selects the constant 1 only when a split row exists for the source article and
            // Auspraegung.
            string commandText = "select 1 from ELBELORPpsArtikelSplit with (readuncommitted) where Mandant = @Mandant AND ArtikelnummerQuelle = @Artikel AND AuspraegungIDQuelle = @AuspraegungId";

            object param = new
            {
                Mandant = man.Id,
                Artikel = artikel,
                AuspraegungId = auspraegungId
            };

            int? r = man.MainDevice.ExecuteScalar<int?>(commandText,param);

            // No matching row leaves r null, so the comparison gives false; any matching row gives
            // true.
            return r == 1;
        }


        public static int? GetBelegPositionsHandle(Mandant man, int faBelID, string artikel, int auspraegungId, short rueckmelungTyp)
        {
            // TOP 1 together with the ORDER BY appended below returns the lowest BelPosID when
            // several positions of the order share the same resource and Auspraegung.
            string where = "SELECT TOP 1 BelPosID FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted) WHERE Mandant = @Mandant AND BelID = @BelID AND RessourceNummer = @Artikel and AuspraegungID = @AuspraegungID";

            // RMT siehe RmRessourcentyp
            switch (rueckmelungTyp)
            {
                // Type 2 restricts the search to MA positions and 7 to VS positions; any other
                // value adds no type filter, so a position of any resource type can match.
                case 2:
                    where += " and RessourceTyp = 'MA'";
                    break;
                case 7:
                    where += " and RessourceTyp = 'VS'";
                    break;
            }

            where += " ORDER BY BelPosID ASC";

            object param = new
            {
                Mandant = man.Id,
                BelID = faBelID,
                Artikel = artikel,
                AuspraegungID = auspraegungId
            };
            
            // Null when the order has no matching position.
            int? positionsHandle = man.MainDevice.ExecuteScalar<int?>(where, param);

            return positionsHandle;
        }


        public static int? GetBelegPositionsHandleAG(Mandant man, int faBelID, string arbeitsgang)
        {
               // A work step matches by RessourceNummer or by RessourceNummerAg, both bound to the
               // same parameter; the lowest BelPosID wins.
               string where = "SELECT TOP 1 BelPosID FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted) WHERE RessourceTyp = 'AG' AND Mandant = @Mandant AND BelID = @BelID AND (RessourceNummer = @Arbeitsgang or RessourceNummerAg = @Arbeitsgang) ORDER BY BelPosID ASC";
               
            object param = new
            {
                Mandant = man.Id,
                BelID = faBelID,
                Arbeitsgang = arbeitsgang
            };

            int? positionsHandle = man.MainDevice.ExecuteScalar<int?>(where, param);

            return positionsHandle;
        }

        public static int? GetBelegPositionsHandleWZ(Mandant man, int faBelID, string werkzeugnummer)
        {
            // Same lookup restricted to WZ positions, matching on RessourceNummer only.
            string where = "SELECT TOP 1 BelPosID FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted) WHERE RessourceTyp = 'WZ' AND Mandant = @Mandant AND BelID = @BelID AND (RessourceNummer = @Werkzeugnummer) ORDER BY BelPosID ASC";

            object param = new
            {
                Mandant = man.Id,
                BelID = faBelID,
                Werkzeugnummer = werkzeugnummer
            };

            int? positionsHandle = man.MainDevice.ExecuteScalar<int?>(where, param);

            return positionsHandle;
        }

    }
}
