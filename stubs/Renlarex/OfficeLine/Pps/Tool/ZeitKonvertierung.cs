// Stand-in for the Renlarex host: production time texts, "h:mm[:ss]" or a plain number of hours
// (Renlarex.OfficeLine.Pps.Tool.ZeitKonvertierung).
using System;
using System.Globalization;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.Tool
{
    public static class ZeitKonvertierung
    {
        public static double TextToTimeSeconds(string text, Mandant mandant)
        {
            if (string.IsNullOrWhiteSpace(text)) return 0;
            var parts = text.Trim().Split(':');
            if (parts.Length == 1) return Number(parts[0]) * 3600;
            var seconds = Number(parts[0]) * 3600 + Number(parts[1]) * 60;
            if (parts.Length > 2) seconds += Number(parts[2]);
            return seconds;
        }

        public static double TextToTimeHours(string text, Mandant mandant) => TextToTimeSeconds(text, mandant) / 3600;

        /// <summary>Hours as "h:mm:ss".</summary>
        public static string TimeToText(double hours, Mandant mandant) => TimeToText(hours, mandant, false, false);

        public static string TimeToText(double hours, Mandant mandant, bool ohneSekunden, bool mitTagen)
        {
            var total = (long)Math.Round(Math.Abs(hours) * 3600);
            var text = (total / 3600).ToString(CultureInfo.InvariantCulture) + ":" + (total / 60 % 60).ToString("00") + (ohneSekunden ? "" : ":" + (total % 60).ToString("00"));
            return hours < 0 ? "-" + text : text;
        }

        private static double Number(string s)
        {
            s = s.Trim().Replace(',', '.');
            return s.Length == 0 ? 0 : double.Parse(s, CultureInfo.InvariantCulture);
        }
    }
}
