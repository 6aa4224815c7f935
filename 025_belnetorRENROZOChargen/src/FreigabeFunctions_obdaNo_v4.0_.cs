/*
 * Helpers for a lot's release state. They read the stored release status from ELBELORChargen and
 * look up label text for block reasons and special releases in ELBELORGruppen, each under its own
 * group type. InitFreigabeStatus sets the starting release state on a lot object in memory only,
 * so the caller has to save the lot afterwards.
 */
using Dapper;
using System;
using System.Data;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    public static class FreigabeFunctions
    {
        public static FreigabeStatus GetFreigabeStatus(IDbConnection conn, IDbTransaction transaction, short manId, string artikel, int auspraegungId, string charge)
        {
            string cs = "select abaFreigabeStatus from ELBELORChargen with (readuncommitted) where Mandant=@Mandant and Artikel=@Artikel and AuspraegungId=@AuspraegungId and Charge=@Charge";
            var para = new { Mandant = manId, AuspraegungId = auspraegungId, Artikel = artikel, Charge = charge };
            // When no row matches, ExecuteScalar gives the default value of the FreigabeStatus
            // enum.
            return conn.ExecuteScalar<FreigabeStatus>(cs, para, transaction);
        }
        public static string SperrgrundBezeichnung(IDbConnection conn, IDbTransaction trans, short manId, int sperrgrund)
        {
            // The reason number is placed into the text as a quoted literal because Gruppe is
            // compared as text, so reason 5 becomes '5'.
            string cs = string.Format("select Bezeichnung from ELBELORGruppen with (readuncommitted) where Mandant = @manId and Typ = @typ and Gruppe = '{0}'", sperrgrund);
            return conn.ExecuteScalar<string>(cs, new { manId = manId, typ = 1250203802 }, trans);
        }
        public static string FreigabeBezeichnung( IDbConnection conn, IDbTransaction trans, short manId, int freigabe)
        {
            string cs = string.Format("select Bezeichnung from ELBELORGruppen with (readuncommitted) where Mandant = @manId and Typ = @typ and Gruppe = '{0}'", freigabe);
            return conn.ExecuteScalar<string>(cs, new { manId = manId, typ = 1250203803 }, trans);
        }
        public static void InitFreigabeStatus(IDbConnection conn, IDbTransaction trans, short manId, ArtikelItem artikel, ChargeItem charge)
        {
            // A lot that is already released is never changed here.
            if (charge.abaFreigabeStatus == FreigabeStatus.Freigegeben)
                return;
            var sofortFreigeben = artikel.UserDefinedFields["USER_ChargeSofortFreigeben"].GetValue<bool>() == true;
            // The article flag or the mandant property is enough on its own to release the lot at
            // once.
            sofortFreigeben = sofortFreigeben || MandantPropertyManager.GetBoolValue(conn, trans, manId, 250203910, false);

            if (!sofortFreigeben)
            {
                // Only an unknown status becomes open; a lot that is blocked or specially released
                // keeps its state.
                if (charge.abaFreigabeStatus == FreigabeStatus.Unbekannt)
                    charge.abaFreigabeStatus = FreigabeStatus.Offen;
            }
            else
            {
                // The lot is marked released by the system user with the current time.
                charge.abaFreigabeStatus = FreigabeStatus.Freigegeben;
                charge.IstFreigegeben = true;
                charge.FreigegebenVon = "<System>";
                charge.Freigabedatum = DateTime.Now;
            }
        }
    }
}
