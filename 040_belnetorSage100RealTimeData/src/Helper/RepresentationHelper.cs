/*
 * Helpers that prepare containers and responses for the client. The error methods either copy
 * ApplicationStateInfo items into a container's "Errors" child, or turn them into a single message
 * on a response or result and set a matching status. Errors take precedence over warnings, and
 * warnings over plain info messages. Other members copy container header values, prefix child
 * field names for grid children, and name field representation states.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Workspace;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.RealTimeData.Helper
{
    public static class RepresentationHelper
    {
        /// <summary>
        /// Values 0 to 4 name how a field is presented. READONLY shares the value 2 with ReadOnly,
        /// so parsing either name gives 2, while turning 2 back into a name may return either.
        /// </summary>
        public enum FieldRepresentations
        {
            None = 0,
            Hidden = 1,
            ReadOnly = 2,
            Disabled = 3,
            // names of 097: read-only fields; a state that changes no field
            READONLY = ReadOnly,
            NotModified = 4
        }

        /// <summary>
        /// Kopiert eine Datenkorbkopf
        /// </summary>
        /// <param name="source"></param>
        /// <param name="target"></param>
        public static void CopyHeader(DataContainer source, DataContainer target)
        {
            // Only the uuid and the last-updated value are copied; the fields and children of
            // source are not.
            target.UuidValue = source.UuidValue;
            target.LastUpdated = source.LastUpdated;
        }

        /// <summary>
        /// Hängt die fehler an einen datencontainer an
        /// </summary>
        /// <param name="errors"></param>
        /// <param name="dataContainerAppend"></param>
        public static void ApplicationErrorsToDataContainer(ApplicationStateInfo errors, DataContainer dataContainerAppend)
        {
            // Unlike ErrorsAndWarningsToContainer, this always calls SetChild for "Errors", with
            // an empty list when errors is null or empty. Each item keeps the description the
            // AppErrorUntidy constructor gives it.
            var errorTidyList = new AppErrorsUntidy();
            if (errors != null)
            {
                foreach (var error in errors)
                {
                    var errorUntidy = new AppErrorUntidy(error);
                    errorTidyList.Add(errorUntidy);
                }
            }

            dataContainerAppend.SetChild(errorTidyList, "Errors");
        }

        public static void AppendErrorsToResponse(DataServiceExecuteResponse response, ApplicationStateInfo errors, IList<string> infoMessageList)
        {
            // Null inputs are replaced by empty collections, so the branch tests below need no
            // null checks.
            if (errors == null) errors = new ApplicationStateInfo();
            if (infoMessageList == null) infoMessageList = new List<string>();

            // Only one message is added, from the first branch that applies. Any error gives an
            // Error message and Error status. Otherwise warnings give a Warning message with
            // status Ok, and otherwise info messages give an Info message with status Ok. With
            // none of these, response.Status is left unchanged.
            if (errors.NumberOfErrors > 0)
            {
                // The text uses errors.Count rather than NumberOfErrors, so warnings held in the
                // same collection are included in the number.
                var responseInfo = $"{errors.Count} Fehlermeldungen vorhanden.";
                responseInfo += Environment.NewLine + errors.GetDescriptionSummary();

                response.Messages.Add(new DataActionResultMessage
                {
                    Severity = DataActionResultMessageSeverity.Error,
                    Message = responseInfo,
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                response.Status = DataActionResultStatus.Error;
            }
            else if (errors.NumberOfWarnings > 0)
            {
                var responseInfo = $"{errors.Count} Warnungen vorhanden.";
                responseInfo += Environment.NewLine + errors.GetDescriptionSummary();
                response.Messages.Add(new DataActionResultMessage
                {
                    Severity = DataActionResultMessageSeverity.Warning,
                    Message = responseInfo,
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                response.Status = DataActionResultStatus.Ok;
            }
            else if (infoMessageList.Any())
            {
                var responseInfo = $"{infoMessageList.Count} Meldungen vorhanden.";
                // The info text comes from GetInfoMessageSummary, so at most eight messages are
                // listed before "und weitere". MessageCode stays "SERVERERROR" for every severity.
                responseInfo += Environment.NewLine + HelperFunctions.GetInfoMessageSummary(infoMessageList);
                response.Messages.Add(new DataActionResultMessage
                {
                    Severity = DataActionResultMessageSeverity.Info,
                    Message = responseInfo,
                    MessageCode = "SERVERERROR",
                    Detail = HelperFunctions.GetInfoMessageSummary(infoMessageList),
                    StackTrace = ""
                });
                response.Status = DataActionResultStatus.Ok;
            }
        }

        public static void AppendErrorsToResult(DataActionResult result, ApplicationStateInfo errors, IList<string> infoMessageList)
        {
            // Null handling, branch order and message texts match AppendErrorsToResponse, but the
            // message and status go onto a DataActionResult.
            if (errors == null) errors = new ApplicationStateInfo();
            if (infoMessageList == null) infoMessageList = new List<string>();

            // Like AppendErrorsToResponse, errors are added here with Error severity, and
            // the status is set to Error.
            if (errors.NumberOfErrors > 0)
            {
                var responseInfo = $"{errors.Count} Fehlermeldungen vorhanden.";
                responseInfo += Environment.NewLine + errors.GetDescriptionSummary();

                result.Messages.Add(new DataActionResultMessage
                {
                    Severity = DataActionResultMessageSeverity.Error,
                    Message = responseInfo,
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                result.Status = DataActionResultStatus.Error;
            }
            else if (errors.NumberOfWarnings > 0)
            {
                var responseInfo = $"{errors.Count} Warnungen vorhanden.";
                responseInfo += Environment.NewLine + errors.GetDescriptionSummary();
                result.Messages.Add(new DataActionResultMessage
                {
                    Severity = DataActionResultMessageSeverity.Warning,
                    Message = responseInfo,
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                result.Status = DataActionResultStatus.Ok;
            }
            else if (infoMessageList.Any())
            {
                var responseInfo = $"{infoMessageList.Count} Meldungen vorhanden.";
                responseInfo += Environment.NewLine + HelperFunctions.GetInfoMessageSummary(infoMessageList);
                result.Messages.Add(new DataActionResultMessage
                {
                    Severity = DataActionResultMessageSeverity.Info,
                    Message = responseInfo,
                    MessageCode = "SERVERERROR",
                    Detail = HelperFunctions.GetInfoMessageSummary(infoMessageList),
                    StackTrace = ""
                });
                // When there are no errors, warnings or info messages, result is left unchanged.
                result.Status = DataActionResultStatus.Ok;
            }
        }

        /// <summary>
        /// Fügt die GridChild statt einzelner Felder den Feldern hinzu
        /// </summary>
        /// <param name="childFields">Felder des Childs</param>
        /// <param name="dc">Child Container</param>
        /// <param name="dtoChildName">Name des Childs</param>
        public static IList<string> AddGridChildFields(IList<string> childFields, DataContainer dc, string dtoChildName)
        {
            // Returns a new list, which is empty when the child name is null or blank. Otherwise
            // each field is prefixed as "name|uuid|field": child "Pos" with uuid value U and field
            // "Menge" gives "Pos|U|Menge". When a name is given, childFields and dc must not be
            // null.
            List<string> fields = new List<string>();
            if (string.IsNullOrWhiteSpace(dtoChildName)) return fields;
            var defaultName = dtoChildName + "|" + dc.UuidValue + "|";
            childFields.ForEach(f => fields.Add(defaultName + f));
            return fields;
        }
    }
}
