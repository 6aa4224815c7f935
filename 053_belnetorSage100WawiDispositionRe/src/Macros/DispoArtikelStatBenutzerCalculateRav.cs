/*
 * Macro that computes a Rav quantity for one abaDisArtikelStatistikBenutzer record and writes it
 * back into the _RavMengeNeu parameter. Inputs come from optional parameters; a positive record id
 * and a user name are required. One SQL query adds the open Sollmenge from
 * abaDisAutoDispohierarchie due up to the end date and subtracts GGBestelltOffen of 'EK' rows from
 * abaDisRahmenvertragHerkunft for the same client, article, variant and location. Negative results
 * become zero; failures are logged and cancel the macro.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoArtikelStatBenutzerCalculateRav : MacroProcessBase
    {
        protected override string Name => "DispoArtikelStatBenutzerCalculateRav";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var rec_ID = 0;
                var Benutzer = "";
                // An end date that is not passed stays at DateTime.MinValue, and that value then
                // bounds Sollendetermin in the query.
                var date_ravStart = new DateTime();
                var date_ravEnde = new DateTime();
                decimal decimal_ravEditedValue = 0;

                if (parameters.Any(p => p.Name == "_RecordId"))
                    rec_ID = parameters.TryGetItem("_RecordId")?.Value.ToInt32() ?? 0;
                if (parameters.Any(p => p.Name == "_Benutzer"))
                    Benutzer = parameters.TryGetItem("_Benutzer")?.Value.ToString();
                if (parameters.Any(p => p.Name == "_RavBeginnDatum"))
                    date_ravStart = parameters.TryGetItem("_RavBeginnDatum")?.Value.ToDateTime() ?? DateTime.Today;
                if (parameters.Any(p => p.Name == "_RavEndeDatum"))
                    date_ravEnde = parameters.TryGetItem("_RavEndeDatum")?.Value.ToDateTime() ?? DateTime.Today;
                if (parameters.Any(p => p.Name == "_RavMengeNeu"))
                    decimal_ravEditedValue = parameters.TryGetItem("_RavMengeNeu")?.Value.ToDecimal() ?? 0;


                date_ravStart = DateTime.Today;

                // Validation runs after reading, so a missing id (left at 0) or user raises an
                // ApplicationException that the catch block turns into a cancel with this text.
                if (rec_ID <= 0)
                    throw new ApplicationException("Datensatz (RecordId) nicht angegeben.");
                if (string.IsNullOrEmpty(Benutzer))
                    throw new ApplicationException("Benutzer nicht angegeben.");

                // For the matching user row the subquery builds two partial sums and adds them:
                // the remaining hierarchy demand (Sollmenge minus MengeFromBestand minus
                // MengeGedeckt, nulls as 0) and the negated open GGBestelltOffen of Typ 'EK'.
                // Example: 100 − 20 − 10 = 70 demand and 30 open give 70 + (−30) = 40. The
                // readuncommitted hints read without waiting for locks and may see uncommitted
                // rows.
                string sqlDisponierenRav =
                    "Select" +
                    "(" +
                    "    select sum(isnull(summe, 0)) from" +
                    "    (select sum((isnull(h.Sollmenge, 0) - isnull(MengeFromBestand, 0) - isnull(MengeGedeckt, 0))) summe" +
                    "       from abaDisAutoDispohierarchie h " +
                    "       where h.Mandant = das.Mandant " +
                    "           and h.Artikelnummer = das.Artikelnummer " +
                    "           and h.AuspraegungId = das.AuspraegungID " +
                    "           and h.Standort = das.Standort " +
                    "           and h.Sollendetermin <= @ravEndeDatum " +
                    "       union " +
                    "         " +
                    "       select sum(-1 * case when Typ = 'EK' then rh.GGBestelltOffen else 0 end) as summ" +
                    "       from abaDisRahmenvertragHerkunft rh with(readuncommitted)" +
                    "       where rh.Mandant = das.Mandant " +
                    "           and rh.Artikelnummer = das.Artikelnummer " +
                    "           and rh.AuspraegungID = das.AuspraegungID " +
                    "           and rh.Standort = das.Standort " +
                    "       group by rh.Mandant, rh.Artikelnummer, rh.AuspraegungID, rh.Standort" +
                    "   ) v" +
                    ") as DisponierenRahmen" +
                    "   from abaDisArtikelStatistikBenutzer" +
                    "   inner join abaDisArtikelStatistik das with(readuncommitted)" +
                    "       on abaDisArtikelStatistikBenutzer.Mandant = das.Mandant" +
                    "       and abaDisArtikelStatistikBenutzer.Artikelnummer = das.Artikelnummer" +
                    "       and abaDisArtikelStatistikBenutzer.AuspraegungID = das.AuspraegungID" +
                    "       and abaDisArtikelStatistikBenutzer.Standort = das.Standort" +
                    "   where abaDisArtikelStatistikBenutzer.Mandant = @Mandant" +
                    "       and abaDisArtikelStatistikBenutzer.ConnId = @ConnId" +
                    "       and abaDisArtikelStatistikBenutzer.Benutzer = @username" +
                    "       and abaDisArtikelStatistikBenutzer.RecordId = @recordID";

                // If several rows matched, only the first result is taken.
                decimal decimal_DisponierenRav = GenericDeviceDapper.QueryFirstOrDefault<decimal>(Mandant.MainDevice,
                    sqlDisponierenRav, new
                    {
                        Mandant = Mandant.Id,
                        ConnId = Mandant.Id,
                        username = Benutzer,
                        recordID = rec_ID,
                        ravStartDatum = date_ravStart,
                        ravEndeDatum = date_ravEnde,
                    });

                // A surplus on the 'EK' side, for example 30 demand against 50 open giving −20, is
                // reported as 0 rather than as a negative quantity.
                if (decimal_DisponierenRav <= 0)
                    decimal_DisponierenRav = 0;

                // The result replaces the value of the incoming _RavMengeNeu parameter instead of
                // adding a new one, so the caller has to supply that parameter; the number is
                // formatted with the invariant culture.
                parameters.TryGetItem("_RavMengeNeu").Value =
                    decimal_DisponierenRav.ToString(System.Globalization.CultureInfo.InvariantCulture);


                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception exc)
            {
                // Logged before cancelling, so validation and SQL errors both reach the trace log
                // while the caller sees only the message.
                TraceLog.LogException(exc);
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
