using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Renlarex.Core.DataAccess;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper
{
    /// <summary>
    /// Weitere nützliche details an Daten
    /// </summary>
    public static class HelperFunctions
    {
        #region ### Public ###

        /// <summary>
        /// Für Meldungsliste eine kurze Zusammenfassung ausgeben
        /// </summary>
        /// <param name="infoMessageList">Liste mit Meldungen</param>
        /// <returns>Ausgabe der ersten Meldung bzw je nachdem wie viele es gibt</returns>
        public static string GetInfoMessageSummary(IList<string> infoMessageList)
        {
            var sum = new StringBuilder();
            // A single message is returned as it is, with no "-> " prefix; an empty list gives an
            // empty string.
            if (infoMessageList.Count == 1)
                return infoMessageList[0];
            // At most eight lines are listed; with twelve messages, lines 1 to 8 are shown
            // followed by "und weitere".
            for (var i = 0; i < Math.Min(8, infoMessageList.Count); i++)
            {
                if (i > 0)
                    sum.Append(Environment.NewLine);
                sum.AppendFormat(@"-> {0}", infoMessageList[i]);
            }
            // With exactly eight messages, no "und weitere" line is added.
            if (infoMessageList.Count <= 8) return sum.ToString();
            sum.Append(Environment.NewLine);
            sum.Append(@"und weitere");
            return sum.ToString();
        }

        /// <summary>
        /// Hilfsfunktion um die speziellen dataservice context tags auszulesen.
        /// Erlaubt: IsDeleted, IsDirty, IsSelected, IsTemporarySaved, $uuid.
        /// </summary>
        /// <param name="dc">Datensatz mit tag.</param>
        /// <param name="dataServiceContextTag">Wert des Tags.</param>
        public static object GetDataServiceContextTagValue(DataContainer dc, string dataServiceContextTag)
        {
            // Only these tag names are accepted; any other name throws NotSupportedException, even
            // when the container holds a field with that name.
            string[] tags = {"IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved", "$uuid"};
            if (!tags.Contains(dataServiceContextTag))
                throw new NotSupportedException("Tag '" + dataServiceContextTag + "' nicht unterstützt.");
            // An accepted tag that is missing from the container gives null rather than an
            // exception.
            if (!dc.ContainsField(dataServiceContextTag))
                return null;
            return dc[dataServiceContextTag];
        }

        /// <summary>
        /// Hilfsfunktion um die speziellen dataservice context tags auszulesen.
        /// Erlaubt: IsDeleted, IsDirty, IsSelected, IsTemporarySaved.
        /// </summary>
        /// <param name="dc">Datensatz mit tag.</param>
        /// <param name="dataServiceContextTag">Wert des Tags als bool, wenn enthalten.</param>
        public static bool? GetDataServiceContextTagValue2(DataContainer dc, string dataServiceContextTag)
        {
            // $uuid is left out here because its value is not a boolean.
            string[] tags = {@"IsDeleted", @"IsDirty", @"IsSelected", @"IsTemporarySaved"};
            if (!tags.Contains(dataServiceContextTag))
                throw new NotSupportedException("Tag '" + dataServiceContextTag + "' nicht unterstützt.");
            // Null means the tag is absent, so callers can tell absent apart from false.
            if (!dc.ContainsField(dataServiceContextTag))
                return null;
            return Conversion.ToBoolean(dc[dataServiceContextTag]);
        }
        #endregion
    }
}
