/*
 * Reads document-release settings and already-booked quantities for mobile data capture from the
 * database. The ID markers returned by GetBelegartMdeBelegFreigabeMengeModus's sibling
 * GetBelegartMdeBelegFreigabeMenge are meant as the input to MdeBelegFreigabeMengeErfuellt, which
 * sums base quantities of positions on documents carrying those markers.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Data.Common;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde
{
    public static class BelegFreigabeAbfData
    {
        public static AbfBelegFreigabeMengeModus AbfBelegartMdeBelegFreigabeMengeModus(Mandant man, Beleg beleg)
        {
            // The stored user property is converted to a 16-bit integer and cast, so the enum's
            // numeric values must match the numbers kept in the document type.
            return (AbfBelegFreigabeMengeModus)beleg.Belegart.UserProperties(man)["USER_MdeBelegFreigabeMengeModus"].Value.ToInt16();
        }

        public static string[] GetBelegartMdeBelegFreigabeMenge(Mandant man, int belId, Erfassungsart erfassungsart)
        {
            // Any capture type other than EK is treated as VK.
            var abf = erfassungsart == Erfassungsart.EK ? "EK" : "VK";
            // IstSollbeleg = 0 keeps only non-target documents; the interpolated abf is always the
            // literal EK or VK, never user input.
            var sql = $@"select distinct Belegkennzeichen from abaMdeBelege with (readuncommitted) 
                 where Mandant = @Mandant and ReferenzBelId = @belId and ReferenzTyp = '{abf}' and IstSollbeleg = 0";

            return man.MainDevice.QueryString(sql, new {
                Mandant = man.Id,belId
            }).ToArray();
        }

        public static decimal MdeBelegFreigabeMengeErfuellt(Mandant man, string[] belegkennzeichen, Erfassungsart erfassungsart, int belId, bool belIdIsReferenzBelId, BelegPosition belegPosition)
        {
            var abf = erfassungsart == Erfassungsart.EK ? "EK" : "VK";

            // The table pair is chosen by abf, and belIdIsReferenzBelId decides whether belId
            // matches the document itself or the document it refers to.
            var sql = $@"select SUM(bp.MengeBasis) as MengeBasis from ELBELOR{abf}BelegePositionen bp with (readuncommitted) 
                        inner join ELBELOR{abf}Belege b with (readuncommitted) on b.Mandant = bp.Mandant and b.BelID = bp.BelID
                        where bp.Mandant = @Mandant and {(belIdIsReferenzBelId ? "b.ReferenzBelId" : "b.BelId")} = @belId";

            // A position with a process position handle is matched by that handle alone; otherwise
            // by article number plus variant.
            if (belegPosition.VorgangspositionsHandle > 0)
                sql += $@" and bp.VorPosId = @vorPosId ";
            else
                sql += $@" and bp.Artikelnummer = @artikelnummer and bp.AuspraegungID = @auspraegungId ";

            // Dapper expands the array parameter into one placeholder per marker for the IN list.
            sql += $@" and b.Belegkennzeichen in @belegkennzeichen";

            return man.MainDevice.ExecuteScalar<decimal>(sql, new { 
                Mandant = man.Id,
                belId,
                artikelnummer = belegPosition.Artikelnummer,
                auspraegungId = belegPosition.AuspraegungsHandle,
                belegkennzeichen,                
                vorPosId = belegPosition.VorgangspositionsHandle
            });
        }
    }
}
