/*
 * Fills and refreshes the description texts of an MdeBelegPosition. ReplacePlaceholders swaps
 * @-tokens in a template for the position's batch, serial, shipping-unit, storage-place and
 * user-field data. RefreshBezeichnungByMdeBelegart gets templates from a document builder through
 * a user-input event and stores the filled results. RefreshBezeichnungByRequest instead copies
 * ready texts from a request onto the position and, if asked, onto its SollBelegPosition.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next
{
    public class MdeBelegPositionHelper
    {
        /// <summary>
        /// Each list is built only when its token appears, which is detected case-insensitively. A
        /// token with no data is removed, because string.Replace with a null replacement deletes
        /// the match.
        /// </summary>
        public static string ReplacePlaceholders(string input, MdeBelegPosition position)
        {
            if (string.IsNullOrEmpty(input) || position == null)
            {
                return input;
            }

            var chargen = new System.Collections.Generic.List<string>();
            var seriennummern = new System.Collections.Generic.List<string>();
            var versandeinheiten = new System.Collections.Generic.List<string>();
            string lagerplatz = null;
            string herkunftslagerplatz = null;

            if (input.ToLower().Contains("@chargen"))
            {
                // Every batch of every reference becomes "Charge (Menge Einheit)" with
                // MengeBasisNKS decimals. For example, charge L1 with 2.5 kg and NKS 2 gives "L1
                // (2.50 kg)". A missing quantity shows as zero.
                chargen = position.Referenzen.SelectMany(r => r.Chargen ?? new System.Collections.Generic.List<MdeBelegPositionReferenzCh>()).Select(c => $"{c.Charge} ({c.Menge.GetValueOrDefault().ToString($"N{position.MengeBasisNKS}")} {position.MengeBasiseinheit})").ToList() ?? new System.Collections.Generic.List<string>();
            }

            if (input.ToLower().Contains("@seriennummern"))
            {
                // Null serial numbers become empty strings, so they still take a slot in the
                // joined list.
                seriennummern = position.Referenzen.SelectMany(r => r.Serien ?? new System.Collections.Generic.List<MdeBelegPositionReferenzSn>()).Select(s => s.Seriennummer ?? "" ).ToList() ?? new System.Collections.Generic.List<string>();
            }

            if (input.ToLower().Contains("@versandeinheiten"))
            {
                versandeinheiten = position.Referenzen.SelectMany(r => r.Paletten ?? new System.Collections.Generic.List<MdeBelegPositionReferenzPal>()).Select(s => $"{s.Versandeinheit}").ToList() ?? new System.Collections.Generic.List<string>();
            }

            if (input.ToLower().Contains("@lagerplatz") && position.Lagerplatz != null)
            {
                lagerplatz = position.Lagerplatz.Kurzbezeichnung;
            }

            if (input.ToLower().Contains("@herkunftslagerplatz") && position.HerkunftLagerplatz != null)
            {
                herkunftslagerplatz = position.HerkunftLagerplatz.Kurzbezeichnung;
            }

            // Works on semicolon-separated segments: each segment that contains @user_ is replaced
            // whole by the value of the first user field whose name it contains. For example,
            // field USER_Farbe with value rot turns "Art;Farbe @user_farbe" into "Art;rot". A null
            // value deletes the segment.
            if (input.ToLower().Contains("@user_"))
            {
                // Zuerst müssen wir den gesamten String anpassen, um das tatsächliche Feld zu extrahieren.
                var strWithPlaceholders = input.Split(';').ToList().Where(f => f.ToLower().Contains("@user_")).ToList();
                foreach (var item in strWithPlaceholders)
                {
                    foreach (var udf in position.UserDefinedFields)
                    {
                        var field = item.Trim().ToLower().Contains(udf.Field.ToLower());
                        if (field)
                            input = input.Replace(item, udf.Value?.ToString());
                    }
                }
            }

            // These replacements are case-sensitive and lists are joined with semicolons.
            // @lagerplatz does not occur inside @herkunftslagerplatz, so the two tokens do not
            // interfere.
            return input.Replace("@chargen", string.Join(";", chargen)).Replace("@seriennummern", (string.Join(";", seriennummern))).Replace("@versandeinheiten", (string.Join(";", versandeinheiten))).Replace("@lagerplatz", lagerplatz).Replace("@herkunftslagerplatz", herkunftslagerplatz);
        }

        /// <summary>
        /// Copies Bezeichnung2 to 7 from the request. Blank values leave the existing text
        /// untouched, so a request only overwrites the fields it fills. A null request or position
        /// changes nothing.
        /// </summary>
        public static void RefreshBezeichnungByRequest(MdeBelegartenEventRequest response, MdeBelegPosition  mdeBelegPosition, bool refreshSollPosition = false)
        {
            if (response == null)
                return;

            if (mdeBelegPosition == null)
                return;

            if (!string.IsNullOrWhiteSpace(response.Bezeichnung2))
            {
                mdeBelegPosition.Bezeichnung2 = response.Bezeichnung2;

                if (refreshSollPosition && mdeBelegPosition.SollBelegPosition != null)
                    mdeBelegPosition.SollBelegPosition.Bezeichnung2 = response.Bezeichnung2;
            }

            if (!string.IsNullOrWhiteSpace(response.Bezeichnung3))
            {
                mdeBelegPosition.Bezeichnung3 = response.Bezeichnung3;

                if (refreshSollPosition && mdeBelegPosition.SollBelegPosition != null)
                    mdeBelegPosition.SollBelegPosition.Bezeichnung3 = response.Bezeichnung3;
            }

            if (!string.IsNullOrWhiteSpace(response.Bezeichnung4))
            {
                mdeBelegPosition.Bezeichnung4 = response.Bezeichnung4;

                if (refreshSollPosition && mdeBelegPosition.SollBelegPosition != null)
                    mdeBelegPosition.SollBelegPosition.Bezeichnung4 = response.Bezeichnung4;
            }

            if (!string.IsNullOrWhiteSpace(response.Bezeichnung5))
            {
                mdeBelegPosition.Bezeichnung5 = response.Bezeichnung5;


                if (refreshSollPosition && mdeBelegPosition.SollBelegPosition != null)
                    mdeBelegPosition.SollBelegPosition.Bezeichnung5 = response.Bezeichnung5;
            }

            if (!string.IsNullOrWhiteSpace(response.Bezeichnung6))
            {
                mdeBelegPosition.Bezeichnung6 = response.Bezeichnung6;

                if (refreshSollPosition && mdeBelegPosition.SollBelegPosition != null)
                    mdeBelegPosition.SollBelegPosition.Bezeichnung6 = response.Bezeichnung6;
            }

            if (!string.IsNullOrWhiteSpace(response.Bezeichnung7))
            {
                mdeBelegPosition.Bezeichnung7 = response.Bezeichnung7;


                if (refreshSollPosition && mdeBelegPosition.SollBelegPosition != null)
                    mdeBelegPosition.SollBelegPosition.Bezeichnung7 = response.Bezeichnung7;
            }

        }
        /// <summary>
        /// Asks the builder for fresh templates via the RefreshMdePositionBezeichnung event and
        /// fills their placeholders from the same position. Only Bezeichnung3 to 7 are written.
        /// Unlike RefreshBezeichnungByRequest, a null or empty template is assigned as it is and
        /// clears that field.
        /// </summary>
        public async Task RefreshBezeichnungByMdeBelegart(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdeBelegPosition)
        {
            if (mdeBuilder == null)
                return;

            if (mdeBelegPosition == null)
                return;

            var response = await mdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.RefreshMdePositionBezeichnung, null, mdeBelegPosition);

            if (response == null)
                return;

            mdeBelegPosition.Bezeichnung3 =ReplacePlaceholders( response.Bezeichnung3, mdeBelegPosition);
            mdeBelegPosition.Bezeichnung4 = ReplacePlaceholders(response.Bezeichnung4, mdeBelegPosition);
            mdeBelegPosition.Bezeichnung5 =ReplacePlaceholders( response.Bezeichnung5, mdeBelegPosition);
            mdeBelegPosition.Bezeichnung6 =ReplacePlaceholders( response.Bezeichnung6, mdeBelegPosition);
            mdeBelegPosition.Bezeichnung7 = ReplacePlaceholders(response.Bezeichnung7, mdeBelegPosition);

        }
    }
  
}
