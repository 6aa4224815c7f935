/*
 * Two static helpers used around document positions and text. GetSelectedBelegPosition picks a
 * Beleg's position that its bag marks as selected and not deleted. MaskiereText replaces special
 * characters with placeholder tokens, or turns the tokens back into characters when demaskieren is
 * true.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System.Linq;
using System.Collections.Generic;
using System;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    public static class ErfassungsHelper
    {
        public static BelegPosition GetSelectedBelegPosition(Beleg beleg)
        {
            // Only a position whose "IsSelected" exists and is true counts, and a missing
            // "IsDeleted" counts as not deleted; the first match wins and null comes back if none
            // matches.
            BelegPosition selectBelegPos = beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])
                                                                                                                   && (!p.Bag.ExistParameter("IsDeleted") || !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));
            return selectBelegPos;
        }

        public static string MaskiereText(string input, bool demaskieren)
        {
            return MaskiereText(input, demaskieren, null);
        }

        public static string MaskiereText(string input, bool demaskieren, List<char> chars)
        {
            try
            {
                // maskieren

                if (chars == null)
                    chars = new List<char>() { ':', '=', '{', '}' };

                // Each character becomes "$xx", its code as four digits, then "xx$"; for example
                // ':' (58) becomes "$xx0058xx$".
                string mask = "$xx____xx$";

                string output = string.Empty;
                // Null or empty input yields an empty string.
                if (!string.IsNullOrEmpty(input))
                    output = string.Copy(input);

                foreach (char z in chars)
                {
                    int asciiCode = Convert.ToInt32(z);

                    string newMask = asciiCode.ToString("0000");

                    if (demaskieren)
                    {
                        output = output.Replace(mask.Replace("____", newMask), z.ToString());
                    }
                    else
                    {
                        output = output.Replace(z.ToString(), mask.Replace("____", newMask));
                    }
                }

                return output;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
