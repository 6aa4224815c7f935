/*
 * Derives the MHD from the materials consumed for a production order. It returns the earliest
 * expiry date among the serial numbers booked on feedback records of type 2 for the order named by
 * the serial number's FaBelId.
 */
using belnetor.Shared;
using belnetor.Shared.Data;

using Dapper;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Seriennummern
{
    public class MhdGenMaMhdToFertigmeldung : IMhdGenerator
    {

        public DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummerItem)
        {
            // The joins match each feedback's serial numbers to their stored serial records by
            // mandant, article, variant and serial number. They keep only feedbacks whose article
            // is a resource on a position of the same order, and rows without an expiry date are
            // excluded. A missing FaBelId is sent as 0.
            string strSqlCommand = @"
select
    min(sMA.Verfallsdatum) as Verfallsdatum
from ELBELORPpsRueckmeldungen r with (readuncommitted)
    inner join ELBELORPpsRueckmeldungenSerienNr rs with (readuncommitted)
        on r.Mandant = rs.Mandant
       and r.RueckmeldungID = rs.RueckmeldungID
    inner join abaSeriennummern sMA with (readuncommitted) 
        on r.Mandant = sMA.Mandant
       and r.Artikelnummer = sMA.Artikelnummer
       and r.AuspraegungID = sMA.AuspraegungID
       and rs.Seriennummer = sMA.Seriennummer 
    inner join ELBELORPpsFaBelegePositionen fbp with (readuncommitted)
        on r.Mandant = fbp.Mandant
       and r.Artikelnummer = fbp.RessourceNummer 
       and r.AuspraegungID = fbp.AuspraegungID
       and fbp.BelID = r.BelID
where r.mandant = @mandant and r.BelId = @belid and r.Typ = 2 and sMA.Verfallsdatum is not null
";
            // With no matching rows, min returns NULL and ExecuteScalar<DateTime?> yields
            // null, which is returned as is.
            DateTime? mhd = conn.ExecuteScalar<DateTime?>(strSqlCommand, new { mandant = manId, belid = seriennummerItem.FaBelId.GetValueOrDefault() }, transaction);

            return mhd;
        }

    }
}
