/*
 * Provides string and DataContainer helpers kept compatible with the host's logic. They build a
 * summary of info messages, build a comma list without duplicates, and read a fixed set of context
 * tags from a DataContainer. FocusCellData is a plain holder of three focus strings.
 */
using System;
using System.Linq;
using System.Text;
using System.Collections.Generic;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Helper
{
    public static class HelperFunctions
    {
        #region Methoden um mit der Sagelogik kompatibel zu bleiben.

        /// <summary>
        /// A single message is returned bare. Otherwise at most eight are listed, each prefixed
        /// "-&gt; " and separated by newlines, and "und weitere" follows when there are more. Ten
        /// messages give eight lines plus that suffix; an empty list gives an empty string.
        /// </summary>
        public static string GetInfoMessageSummary(IList<string> infoMessageList)
        {
            var sb = new StringBuilder();

            if (infoMessageList.Count == 1)
                return infoMessageList[0];

            for (var i = 0; i < Math.Min(8, infoMessageList.Count); i++)
            {
                if (i > 0)
                    sb.Append(Environment.NewLine);
                sb.AppendFormat("-> {0}", infoMessageList[i]);
            }

            if (infoMessageList.Count > 8)
            {
                sb.Append(Environment.NewLine);
                sb.Append("und weitere");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Null and empty lists both give an empty string. Otherwise "a","b","a" becomes "a,b",
        /// with first occurrences kept in order.
        /// </summary>
        public static string CreateSeparetedString(IList<string> intFieldlist)
        {
            if (intFieldlist == null)
                return string.Empty;
            if (intFieldlist.Count == 0)
                return string.Empty;

            // Basisfelder der Sagelogik.  Distinct fügt im Aufzählungsstring gleiche Einträge nur einmal hinzu.
            return string.Join(",", intFieldlist.Distinct());
        }

        /// <summary>
        /// Only the five listed tags are accepted, and anything else throws NotSupportedException.
        /// An accepted tag that is missing from the container yields null instead of failing.
        /// </summary>
        public static object GetDataServiceContextTagValue(DataContainer dc, string dataServiceContextTag)
        {
            // Die Tagnamen existieren zwar prinzipiell
            // aber der Datenserviceprovider kennt nicht alle.
            var tagFields = new[] { "IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved", "$uuid" };

            if (!tagFields.Contains(dataServiceContextTag))
                throw new NotSupportedException("Tag '" + dataServiceContextTag + "' nicht unterstützt.");

            return !dc.ContainsField(dataServiceContextTag) ? null : dc[dataServiceContextTag];
        }

        /// <summary>
        /// Works like the method above, but without "$uuid", and returns the value converted to
        /// bool, or null when the field is absent.
        /// </summary>
        public static bool? GetDataServiceContextTagValue2(DataContainer dc, string dataServiceContextTag)
        {
            // Die Tagnamen existieren zwar prinzipiell
            // aber der Datenserviceprovider kennt nicht alle.
            var tagFields = new[] { "IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved" };

            if (!tagFields.Contains(dataServiceContextTag))
                throw new NotSupportedException("Tag '" + dataServiceContextTag + "' nicht unterstützt.");

            return !dc.ContainsField(dataServiceContextTag) ? (bool?)null : Conversion.ToBoolean(dc[dataServiceContextTag]);
        }

        #endregion
    }

    internal class FocusCellData
    {
        public string FocusUuid = String.Empty;
        public string FocusColumnname = String.Empty;
        public string FocusFieldname = String.Empty;
    }
}
