/*
 * Computes a reservation expiry date from a start date (now if none) plus an interval and unit
 * read from the mandant's property manager. An interval of 0 means no expiry, so null is returned.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Integration.Reservierung.Helper
{
    public static class ExpirationCalculator
    {
        public static DateTime? GetExpirationDate(Mandant man, DateTime? date)
        {
            if (!date.HasValue) date = DateTime.Now;
            int intervall = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250209318));
            if (intervall == 0)  return null;
            string einheit = ConversionHelper.ToString(man.PropertyManager.GetValue(250209319));
            if (string.IsNullOrEmpty(einheit)) einheit = "ww";
            
            // An empty unit falls back to weeks, so an interval of 2 with "ww" adds 14 days. An
            // unknown unit returns the start date unchanged.
            switch (einheit)
            {
                case "ww":
                case "wk":
                    return date.Value.AddDays(intervall * 7);
                case "d":
                    return date.Value.AddDays(intervall);
                case "m":
                    return date.Value.AddMonths(intervall);
            }
            return date.Value;
        }
    }
}
