/*
 * Helpers that turn mobile-capture positions into production feedback records (Rueckmeldung) and
 * read production order data from the database. SetMdePosReferenceToRm fills a feedback record's
 * start, end and creation times and its additional text from a position reference;
 * SetAbweichendesErfassungsdatum can then move those times to a captured date given in a user
 * field, so it must run after the times are set. GetPositionsnummer and
 * GetMdeRueckmeldungVerteiler read order positions and each order's share for splitting feedback.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common.Devices;

namespace belnetor.Sage100.Wawi.Mde
{
    public static class BuildPpsData
    {
        public static string GetPositionsnummer(Mandant mandant, int belId, int belPosId)
        {
            // Returns the external position number of one order position, or null when no row
            // matches, because FirstOrDefault on an empty result yields the default.
            var sql = @"select bp.PositionExtern from ELBELORPpsFaBelegePositionen bp with (Readuncommitted) where bp.Mandant = @Mandant and bp.BelID = @belId and bp.BelPosID = @belPosId";
            return GenericDeviceDapper.QueryString(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                BelID = belId,
                BelPosID = belPosId
            }).FirstOrDefault();
        }

        public static void SetMdePosReferenceToRm(MdeBelegPositionReferenz posRef, Rueckmeldung rm)
        {
            // Each time falls back from the capture time on the reference's parent position to the
            // one on the document, then to the document date.
            if (DateTimeHelper.IsValidDate(posRef.Parent.MdeErfassungBeginn))
            {
                rm.DatumZeitStart = posRef.Parent.MdeErfassungBeginn.GetValueOrDefault();
            }
            else
            {
                if (DateTimeHelper.IsValidDate(posRef.Parent.Parent.MdeErfassungBeginn))
                {
                    rm.DatumZeitStart = posRef.Parent.Parent.MdeErfassungBeginn.GetValueOrDefault();
                }
                else
                {
                    rm.DatumZeitStart = posRef.Parent.Parent.Belegdatum.GetValueOrDefault();
                }
            }

            if (DateTimeHelper.IsValidDate(posRef.Parent.MdeErfassungEnde))
            {
                rm.DatumZeitEnde = posRef.Parent.MdeErfassungEnde.GetValueOrDefault();
            }
            else
            {
                if (DateTimeHelper.IsValidDate(posRef.Parent.Parent.MdeErfassungEnde))
                {
                    rm.DatumZeitEnde = posRef.Parent.Parent.MdeErfassungEnde.GetValueOrDefault();
                }
                else
                {
                    rm.DatumZeitEnde = posRef.Parent.Parent.Belegdatum.GetValueOrDefault();
                }
            }

            // The creation time takes the same fallback chain as the start time.
            if (DateTimeHelper.IsValidDate(posRef.Parent.MdeErfassungBeginn))
            {
                rm.DatumErstellt = posRef.Parent.MdeErfassungBeginn.GetValueOrDefault();
            }
            else
            {
                if (DateTimeHelper.IsValidDate(posRef.Parent.Parent.MdeErfassungBeginn))
                {
                    rm.DatumErstellt = posRef.Parent.Parent.MdeErfassungBeginn.GetValueOrDefault();
                }
                else
                {
                    rm.DatumErstellt = posRef.Parent.Parent.Belegdatum.GetValueOrDefault();
                }
            }

            // Existing text gets a line break so the reference string starts on its own line;
            // empty or whitespace-only text is cleared instead.
            if (string.IsNullOrWhiteSpace(rm.Zusatztext))
                rm.Zusatztext = "";
            else
                rm.Zusatztext += Environment.NewLine;

            // When the document memo holds a GesFmBatchId parameter, its value is carried over as
            // "GesFmBatchId:=value;" ahead of the reference's own parameter string.
            var parameterReferenz = ConversionHelper.ToString(posRef.Parent.Parent.Memo).Contains("GesFmBatchId") ? "GesFmBatchId:=" + StringExpression.GetParameter(ConversionHelper.ToString(posRef.Parent.Parent.Memo), "GesFmBatchId", "") + ";" : "";
            parameterReferenz += posRef.ToParameterReferenceString();
            rm.Zusatztext += parameterReferenz;
        }

        public static void SetAbweichendesErfassungsdatum(MdeBelegPosition mdePos, Rueckmeldung rm)
        {
            DateTime? erfassungsdatum;
            erfassungsdatum = null;

            // The position's user field takes priority; the document's field is read only when the
            // position yields no valid date.
            if (mdePos.UserDefinedFields.Contains("USER_MdeErfassungDatum"))
                erfassungsdatum = ConversionHelper.ToDateTime(mdePos.UserDefinedFields["USER_MdeErfassungDatum"].Value);

            if (!DateTimeHelper.IsValidDate(erfassungsdatum.GetValueOrDefault()) && mdePos.Parent.UserDefinedFields.Contains("USER_MdeErfassungDatum"))
                erfassungsdatum = ConversionHelper.ToDateTime(mdePos.Parent.UserDefinedFields["USER_MdeErfassungDatum"].Value);


            // Without a valid captured date the record keeps its times unchanged.
            if (!DateTimeHelper.IsValidDate(erfassungsdatum))
                return;

            // Each time moves by whole days to the captured date and keeps its time of day; a
            // start at 14:30 with a captured date three days later gets 3 added and stays at
            // 14:30.
            rm.DatumZeitStart = rm.DatumZeitStart.AddDays((erfassungsdatum.Value.Date - rm.DatumZeitStart.Date).TotalDays);
            rm.DatumZeitEnde = rm.DatumZeitEnde.AddDays((erfassungsdatum.Value.Date - rm.DatumZeitEnde.Date).TotalDays);
            rm.DatumErstellt = rm.DatumErstellt.AddDays((erfassungsdatum.Value.Date - rm.DatumErstellt.Date).TotalDays);
        }

        public static List<MdeRueckmeldungVerteiler> GetMdeRueckmeldungVerteiler(Mandant mandant, int[] belIds, string[] ressourcenummer)
        {
            // One row per order and matching 'AG' position, sorted by planned start and order ID.
            // The resource filter matches either the position's resource number or its work-step
            // resource, which falls back to the work step's default resource. The left join keeps
            // orders without a matching position, with empty position columns. Totals are summed
            // over the whole client and so over all returned rows; shares are 0 when the total is
            // 0, and orders of 30 and 70 out of 100 get 30 and 70 percent.
            var sql = @"select b.BelId, b.Fertigungmenge, b.Sollstarttermin, SUM(b.Fertigungmenge) OVER(PARTITION BY b.Mandant) as FertigungMengeGesamt, CASE sum(b.Fertigungmenge) OVER(PARTITION BY b.Mandant) WHEN 0 THEN 0   ELSE 100 / sum(b.Fertigungmenge) OVER(PARTITION BY b.Mandant) * b.Fertigungmenge END AS AnteilProzentMenge, bp.RessourceNummer, isnull(bp.RessourceNummerAg, (select top 1 ag.DefaultRessourceNummer from ELBELORPpsArbeitsgaenge ag                                                     where ag.Mandant = b.Mandant and ag.Arbeitsgangnummer = bp.RessourceNummer)) as RessourceNummerAg, bp.BelPosId, bp.SollStueckzeit, SUM(bp.SollStueckzeit) OVER(PARTITION BY b.Mandant) as SollStueckzeitGesamt, CASE SUM(bp.SollStueckzeit) OVER(PARTITION BY b.Mandant) WHEN 0 THEN 0   ELSE 100 / SUM(bp.SollStueckzeit) OVER(PARTITION BY b.Mandant) * bp.SollStueckzeit END AS AnteilProzentStueckzeit from ELBELORPpsFaBelege b with(readuncommitted) left join ELBELORPpsFaBelegePositionen bp with (readuncommitted) on bp.Mandant = b.Mandant and bp.BelID = b.BelID and bp.RessourceTyp = 'AG' and (bp.RessourceNummer in @ressourcenummer or isnull(bp.RessourceNummerAg, (select top 1 ag.DefaultRessourceNummer from ELBELORPpsArbeitsgaenge ag                                                where ag.Mandant = b.Mandant and ag.Arbeitsgangnummer = bp.RessourceNummer)) in @ressourcenummer) where b.Mandant = @Mandant and b.BelID in @belIds group by b.Mandant, b.BelID, b.Fertigungmenge, b.Sollstarttermin, bp.BelPosID, bp.RessourceNummer, bp.RessourceNummerAg, bp.RessourcenummerAP, bp.SollStueckzeit order by b.Sollstarttermin, b.BelID";
            var result = GenericDeviceDapper.Query<MdeRueckmeldungVerteiler>(mandant.MainDevice, sql, new
            {
                Mandant = mandant.Id,
                BelIds = belIds,
                Ressourcenummer = ressourcenummer
            }).ToList();

            return result;
        }
    }
}
