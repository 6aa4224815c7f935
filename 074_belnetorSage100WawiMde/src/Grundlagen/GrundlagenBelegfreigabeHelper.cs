/*
 * Reads the release-settings positions of one client through the company's main device and wraps
 * each row, initialised after loading, into the result's MdeBelegartenSollbelegPositionen list; a
 * second helper joins info messages into one text, one message per line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde.Grundlagen;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Grundlagen
{
    /// <summary>The release settings of a client (abaMdeBelegartenFreigabeEinstellungenPositionen) and the info summary.</summary>
    public static class GrundlagenBelegfreigabeHelper
    {
        public static string GetInfoMessageSummary(IList<string> infoMessages) => string.Join(Environment.NewLine, infoMessages);

        public static GrundlagenBelegfreigabe CreateGrundlagenBelegfreigabe(Mandant man, short mandantId)
        {
            // The query filters by the mandantId argument, not by man.Id, so the caller decides
            // whose rows are read; with no rows nothing is added.
            var result = new GrundlagenBelegfreigabe { MandantId = mandantId };
            foreach (var item in man.MainDevice.Query<MdeBelegartenFreigabeEinstellungenPositionenItem>(
                         "select * from abaMdeBelegartenFreigabeEinstellungenPositionen where Mandant = @mandantId", new { mandantId }))
            {
                item.InitializeAfterLoad();
                result.MdeBelegartenSollbelegPositionen.Add(new MdeBelegartenFreigabeEinstellungenPosition(item));
            }
            return result;
        }
    }
}
