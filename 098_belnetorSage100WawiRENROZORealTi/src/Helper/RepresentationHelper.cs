using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper
{
    /// <summary>
    /// Hilfsklasse um Representations von Daten prüfen, kopieren, etc.
    /// </summary>
    public static class RepresentationHelper
    {
        #region ### FieldRepresentations ###
        /// <summary>
        /// mögliche Representation, die für Fields besetzt werden können
        /// </summary>
        public enum FieldRepresentations
        {
            /// <summary>
            /// no visibility
            /// </summary>
            None,
            /// <summary>
            /// hidden data
            /// </summary>
            Hidden,
            /// <summary>
            /// visible but not editable
            /// </summary>
            ReadOnly,
            /// <summary>
            /// visible but disabled (greyed out)
            /// </summary>
            Disabled,
        }
        #endregion
        #region ### Public ###
        /// <summary>
        /// Kopiert den Header eines DataContainers wie LastUpdated, UUID in einen anderen DataContainer
        /// </summary>
        /// <param name="source">Source datacontainer</param>
        /// <param name="target">Target data container</param>
        public static void CopyHeader(DataContainer source, DataContainer target)
        {
            // Only the UUID and the last-updated stamp are copied; no other field of the target is
            // changed.
            target.UuidValue = source.UuidValue;
            target.LastUpdated = source.LastUpdated;
        }
        /// <summary>
        /// Eintragen von Application-Errors als DataContainer
        /// </summary>
        /// <param name="errors">ApplicationStateInfo mit allen Errors</param>
        /// <param name="dataContainerAppend">Container mit allen Errors</param>
        public static void ApplicationErrorsToDataContainer(ApplicationStateInfo errors, DataContainer dataContainerAppend)
        {
            // The Errors child is set even when errors is null, so the container always gets a
            // list, which may be empty.
            AppErrorsUntidy appErrorsUntidy = new AppErrorsUntidy();
            if (errors != null)
            {
                foreach (ApplicationStateInfoItem e in errors)
                {
                    AppErrorUntidy ee = new AppErrorUntidy(e);
                    appErrorsUntidy.Add(ee);
                }
            }
            // SetChild under the name "Errors"; calling this again on the same container uses the
            // same child name.
            dataContainerAppend.SetChild(appErrorsUntidy, "Errors");
        }
        /// <summary>
        /// Zusammenfassung der Fehlermeldungen als Response-Meldung
        /// </summary>
        /// <param name="response">Der DataServiceExecuteResponse</param>
        /// <param name="errors">Fehlermeldungen - falls vorhanden</param>
        /// <param name="infoMessageList">andere Meldungsinformationen - falls vorhanden</param>
        public static void AppendErrorsToResponse(DataServiceExecuteResponse response, ApplicationStateInfo errors, IList<string> infoMessageList)
        {
            // Null inputs are replaced with empty ones so that the checks below need no null
            // tests; both null gives no message and leaves the status unchanged.
            if (errors == null) errors = new ApplicationStateInfo();
            if (infoMessageList == null) infoMessageList = new List<string>();
            // Only the most severe class is reported: any error hides the warnings and the info
            // list, and any warning hides the info list.
            if (errors.NumberOfErrors > 0)
            {
                // Count is the total of all entries, so with 2 errors and 3 warnings the text
                // reads "5 Fehlermeldungen vorhanden."
                var msg = string.Format("{0} Fehlermeldungen vorhanden.", errors.Count);
                msg += Environment.NewLine;
                msg += errors.GetDescriptionSummary();
                response.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = msg, MessageCode = @"SERVERERROR", Detail = errors.GetDescriptionSummary(), StackTrace = @"" });
                // Failure is set only when real errors exist; warnings and info messages still
                // report success.
                response.Status = DataActionResultStatus.Failure;
            }
            else if (errors.NumberOfWarnings > 0)
            {
                // Here Count also includes every entry, but on this branch there are no errors.
                var msg = string.Format("{0} Warnungen vorhanden.", errors.Count);
                msg += Environment.NewLine;
                msg += errors.GetDescriptionSummary();
                response.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Warning, Message = msg, MessageCode = @"SERVERERROR", Detail = errors.GetDescriptionSummary(), StackTrace = @"" });
                response.Status = DataActionResultStatus.Success;
            }
            else if (infoMessageList.Any())
            {
                // The count covers every info message, while the summary below lists at most
                // eight, e.g. "12 Meldungen vorhanden." above eight lines and "und weitere".
                var msg = string.Format("{0} Meldungen vorhanden.", infoMessageList.Count);
                msg += Environment.NewLine;
                msg += HelperFunctions.GetInfoMessageSummary(infoMessageList);
                response.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Information, Message = msg, MessageCode = @"SERVERERROR", Detail = HelperFunctions.GetInfoMessageSummary(infoMessageList), StackTrace = @"" });
                response.Status = DataActionResultStatus.Success;
            }
        }
        /// <summary>
        /// Zusammenfassung der Fehlermeldungen als Ergebnis-Meldung
        /// </summary>
        /// <param name="result">Der DataActionResult</param>
        /// <param name="errors">Fehlermeldungen - falls vorhanden</param>
        /// <param name="infoMessageList">andere Meldungsinformationen - falls vorhanden</param>
        public static void AppendErrorsToResult(DataActionResult result, ApplicationStateInfo errors, IList<string> infoMessageList)
        {
            // Same null handling as AppendErrorsToResponse; when there is nothing to report,
            // result is left untouched.
            if (errors == null) errors = new ApplicationStateInfo();
            if (infoMessageList == null) infoMessageList = new List<string>();
            // Same priority as in AppendErrorsToResponse: errors first, then warnings, then info.
            if (errors.NumberOfErrors > 0)
            {
                var msg = string.Format("{0} Fehlermeldungen vorhanden.", errors.Count);
                msg += Environment.NewLine;
                msg += errors.GetDescriptionSummary();
                result.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Error, Message = msg, MessageCode = @"SERVERERROR", Detail = errors.GetDescriptionSummary(), StackTrace = @"" });
                result.Status = DataActionResultStatus.Failure;
            }
            else if (errors.NumberOfWarnings > 0)
            {
                var msg = string.Format("{0} Warnungen vorhanden.", errors.Count);
                msg += Environment.NewLine;
                msg += errors.GetDescriptionSummary();
                result.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Warning, Message = msg, MessageCode = @"SERVERERROR", Detail = errors.GetDescriptionSummary(), StackTrace = @"" });
                result.Status = DataActionResultStatus.Success;
            }
            else if (infoMessageList.Any())
            {
                // Here the count is the full list length, while the detail is capped at eight
                // entries.
                var msg = string.Format("{0} Meldungen vorhanden.", infoMessageList.Count);
                msg += Environment.NewLine;
                msg += HelperFunctions.GetInfoMessageSummary(infoMessageList);
                result.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Information, Message = msg, MessageCode = @"SERVERERROR", Detail = HelperFunctions.GetInfoMessageSummary(infoMessageList), StackTrace = @"" });
                result.Status = DataActionResultStatus.Success;
            }
        }

        /// <summary>
        /// Fügt DtoName und Uuid vor eine Feldliste hinzu. Wenn dtoChildName leer ist, wird eine leere Liste zurückgegeben.
        /// </summary>
        /// <param name="childFields">Vorgegebene Feldliste</param>
        /// <param name="dc">DataContainer</param>
        /// <param name="dtoChildName">Name der Tabelle im Formular</param>
        /// <returns>Wenn vorhanden, um Tabellenname und UUID erweiterte Feldliste</returns>
        internal static IList<string> AddGridChildFields(IList<string> childFields, DataContainer dc, string dtoChildName)
        {
            var fields = new List<string>();
            // An empty or whitespace-only child name gives an empty list, and then childFields is
            // not read at all.
            if (string.IsNullOrWhiteSpace(dtoChildName))
                return fields;
            // Each field becomes "name|uuid|field", e.g. "Positionen|<uuid>|Menge", in the same
            // order as childFields.
            var defaultName = dtoChildName + '|' + dc.UuidValue + '|';
            childFields.ForEach(f => fields.Add(defaultName + f));
            return fields;
        }
        #endregion
    }
}
