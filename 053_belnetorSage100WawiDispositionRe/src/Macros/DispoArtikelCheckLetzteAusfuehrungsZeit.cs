/*
 * Macro that reports how old the last completed disposition run is. It reads the newest end time
 * logged under the name DisModel.Execute for the current client, hands it back as
 * _LetzteAusfuehrungsZeit, and turns its age into a German day-and-hour message when it is a full
 * day or older. Only the under-a-day path and the exception path set cancel; the other paths just
 * fill the message.
 */
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoArtikelCheckLetzteAusfuehrungsZeit : MacroProcessBase
    {
        protected override string Name => "DispoArtikelCheckLetzteAusfuehrungsZeit";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var ausfuehrungsZeit = GetLetzteAusfuehrungsZeitEnde(Mandant);
                // The parameter is added before the validity check, so it is returned even when no
                // run was found, then carrying the default DateTime formatted with the invariant
                // culture.
                parameters.Add(new NamedParameter("_LetzteAusfuehrungsZeit", ausfuehrungsZeit.GetValueOrDefault().ToString(System.Globalization.CultureInfo.InvariantCulture)));
                if (!ausfuehrungsZeit.GetValueOrDefault().IsValidDateTime())
                {
                    cancelMessage = "Es wurde noch keine Datenaktualisierung gestartet.";
                    return parameters;
                }

                // Hours is only the hour component of the span (0 to 23), not the total hours; for
                // example 1 day 5 hours 40 minutes gives Days 1 and Hours 5, which picks the
                // singular Tag with the plural Stunden.
                var TimebetweenHours = (DateTime.Now - ausfuehrungsZeit.GetValueOrDefault()).Hours;
                var TimebetweenDays = (DateTime.Now - ausfuehrungsZeit.GetValueOrDefault()).Days;

                if (TimebetweenDays > 0)
                {
                    if (TimebetweenDays == 1)
                    {
                        if (TimebetweenHours == 1)
                            cancelMessage = string.Format("Die letzte Datenaktualisierung ist älter als {0} Tag und {1} Stunde.", TimebetweenDays, TimebetweenHours);
                        else
                            cancelMessage = string.Format("Die letzte Datenaktualisierung ist älter als {0} Tag und {1} Stunden.", TimebetweenDays, TimebetweenHours);
                    }
                    else
                    {
                        if (TimebetweenHours == 1)
                            cancelMessage = string.Format("Die letzte Datenaktualisierung ist älter als {0} Tage und {1} Stunde.", TimebetweenDays, TimebetweenHours);
                        else
                            cancelMessage = string.Format("Die letzte Datenaktualisierung ist älter als {0} Tage und {1} Stunden.", TimebetweenDays, TimebetweenHours);
                    }

                    return parameters;
                }

                // Anything under a full day counts as current, so the message is cleared and
                // cancel is reset.
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }

        /// <summary>
        /// Picks the row with the highest Id, not the latest EndeZeit, so the most recently logged
        /// row wins even if an older row ended later.
        /// </summary>
        private static DateTime? GetLetzteAusfuehrungsZeitEnde(Mandant man)
        {
            var oParameter = new
            {
                manId = man.Id,
                Bezeichnung = "DisModel.Execute"
            };

            string sql = "SELECT TOP 1 EndeZeit FROM abaDisAusfuerungsZeiten " +
                         "WHERE Mandant = @manId " +
                         "AND Bezeichnung = @Bezeichnung " +
                         "ORDER BY Id DESC";

            var result = GenericDeviceDapper.ExecuteScalar<DateTime?>(man.MainDevice, sql, oParameter);
            return result;
        }
    }
}
