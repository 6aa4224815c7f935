/*
 * Returns the earliest expiry date among the batches recorded against the batch's production order
 * in feedback rows of Typ 2. It uses one Dapper scalar query inside the given transaction and
 * returns null when no such batch has a date.
 */
using Dapper;
using System;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    public class MhdGenMaMhdToFertigmeldung : IMhdGenerator
    {
        public DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            //Älteste MHD aus Materialrückmeldungen ermitteln
            var sql = "select min(c.Verfallsdatum) as Verfallsdatum from ELBELORPpsRueckmeldungen r with (readuncommitted)";
            // Links each feedback row to the batches booked on it.
            sql += " inner join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) on r.Mandant = rc.Mandant and r.RueckmeldungID = rc.RueckmeldungID";
            // Looks up each booked batch's master record by client, article, variant and batch
            // number to get its Verfallsdatum.
            sql += " inner join ELBELORChargen c with (readuncommitted) on r.Mandant = c.Mandant and r.Artikelnummer = c.Artikel and r.AuspraegungID = c.AuspraegungID and rc.Charge = c.Charge "; ;
            // Keeps only feedback rows whose article and variant appear as a resource position on
            // the same order.
            sql += " inner join ELBELORPpsFaBelegePositionen fbp with (readuncommitted) on r.Mandant = fbp.Mandant and r.Artikelnummer = fbp.RessourceNummer and r.AuspraegungID = fbp.AuspraegungID and fbp.BelID = r.BelID ";
            sql += " where r.mandant = @mandant and r.BelId = @belid and r.Typ = 2 and c.Verfallsdatum is not null";

            // A null FaBelId is queried as 0. MIN over no rows returns NULL, which comes back as
            // null.
            return conn.ExecuteScalar<DateTime?>(sql, new { mandant = manId, belid = chargeItem.FaBelId.GetValueOrDefault() }, transaction);
        }
    }
}
