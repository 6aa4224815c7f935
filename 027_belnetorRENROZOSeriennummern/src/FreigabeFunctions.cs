/*
 * Reads the stored release status of one serial number, looks up the display text of a block or
 * special-release group, and sets the starting release state on an in-memory serial item. Every
 * query runs on the caller's connection and transaction. All reads use readuncommitted, so rows
 * not yet committed by any transaction are visible.
 */
using System;
using System.Data;
using System.Linq;
using System.Data.SqlClient;
using Dapper;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    public static class FreigabeFunctions
    {
        public static FreigabeStatus GetFreigabeStatus(IDbConnection conn, IDbTransaction transaction, short manId, string artikel, int auspraegungId, string seriennummer)
        {
            string statement = "select abaFreigabeStatus from abaSeriennummern with (readuncommitted) where Mandant=@Mandant and Artikelnummer = @Artikelnummer and AuspraegungId = @AuspraegungId and Seriennummer = @Seriennummer";
            // ExecuteScalar takes the first column of the first row. If no serial row matches,
            // Dapper returns the default value of FreigabeStatus.
            return conn.ExecuteScalar<FreigabeStatus>(statement, new { Mandant = manId, Artikelnummer = artikel, AuspraegungId = auspraegungId, Seriennummer = seriennummer }, transaction);
        }

        public static string SperrgrundBezeichnung(IDbConnection conn, IDbTransaction trans, short manId, int sperrgrund)
        {
            // Block reasons and release reasons both live in ELBELORGruppen, told apart by Typ. The
            // result is null when no group matches.
            string statement = string.Format("select Bezeichnung from ELBELORGruppen with (readuncommitted) where Mandant = @manId and Typ = @typ and Gruppe = '{0}'", sperrgrund);
            return conn.ExecuteScalar<string>(statement, new { manId, typ = 1250203802 }, trans);
        }

        public static string FreigabeBezeichnung(IDbConnection conn, IDbTransaction trans, short manId, int freigabe)
        {
            // Counterpart of SperrgrundBezeichnung for special-release reasons; only the Typ value
            // differs.
            string statement = string.Format("select Bezeichnung from ELBELORGruppen with (readuncommitted) where Mandant = @manId and Typ = @typ and Gruppe = '{0}'", freigabe);
            return conn.ExecuteScalar<string>(statement, new { manId, typ = 1250203803 }, trans);
        }

        /// <summary>
        /// Changes only the passed item and writes nothing to the database. A serial that is
        /// already released is returned untouched, so calling this again keeps its original release
        /// user and date.
        /// </summary>
        public static void InitFreigabeStatus(IDbConnection conn, IDbTransaction trans, short manId,
            belnetor.Shared.Data.ArtikelItem artikel, SeriennummerItem seriennummer)
        {
            if (seriennummer.abaFreigabeStatus == FreigabeStatus.kFreigegeben) return;
            // GetValue yields a nullable here, and an unset field counts as not immediately
            // released.
            var freigegeben = artikel.UserDefinedFields["USER_SeriennummerSofortFreigeben"].GetValue<bool>() ?? false;

            // Mandanteneinstellung überschreibt Sofortfreigabe am Artikel:
            // Immer alle LNR´s als sofort frei implizieren
            freigegeben = freigegeben || Shared.Data.MandantPropertyManager.GetBoolValue(conn, trans, manId, 250209210);

            if (!freigegeben)
            {
                // Without immediate release, only an unchecked serial moves to waiting. Every
                // other status stays as it is, so kGesperrt remains kGesperrt.
                if (seriennummer.abaFreigabeStatus == FreigabeStatus.kNichtGeprueft) seriennummer.abaFreigabeStatus = FreigabeStatus.kWarte_auf_Freigabe;
            }
            else
            {
                // Immediate release records the system marker as the releaser and the local
                // current time as the release date.
                seriennummer.abaFreigabeStatus = FreigabeStatus.kFreigegeben;
                seriennummer.IstFreigegeben = true;
                seriennummer.FreigegebenVon = "<System>";
                seriennummer.Freigabedatum = DateTime.Now;
            }
        }
    }
}
