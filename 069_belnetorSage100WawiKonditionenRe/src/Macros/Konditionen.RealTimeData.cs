/*
 * Supports entry of price-origin conditions for a real-time data service. A macro reserves a
 * number and stores it in a named parameter. The main path is ExecutePreisherkunftErfassungMethod,
 * which dispatches on the request's method name. For the open method, ExecuteOpenPreisherkunft
 * reads a parameter string from the "SubAction" named parameter, unmasks it, extracts the JSON and
 * builds a data container. The result is wrapped in a response whose messages and status come from
 * AppendErrorsToResponse, and the text masking and key-value parsing helpers serve that extraction
 * step. The static helpers keep no fields, so calls share no state beyond the manager and request
 * passed in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Newtonsoft.Json;

using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers;

using Renlarex.Shared.SData.Syndication;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Macros
{
    /// <summary>
    /// Macro that hands each new condition entry a number drawn from the company's main device.
    /// </summary>
    public class MacroErfassungKonditionen : MacroProcessBase
    {
        /// <summary>
        /// Asks GetTan for one number under the key "abakonditionen" for the current company and
        /// writes its decimal text into the "_KonditionIDTan" item. Any exception from the lookup
        /// or the assignment is logged, sets cancel to true and passes the exception's message
        /// back. The same parameters object is returned in both cases.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                int tan = base.Mandant.MainDevice.GetTan("abakonditionen", base.Mandant.Id, 1);
                parameters.TryGetItem("_KonditionIDTan").Value = tan.ToString();
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Left empty; the macro's work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper
{
    /// <summary>
    /// Turns edit-part metadata into field lists for the client representation.
    /// </summary>
    public static class DataServiceHelper
    {
        /// <summary>
        /// Walks every edit-part field once. Each field can land in the hidden, disabled and
        /// read-only lists independently, and the structure metadata is consulted only for
        /// read-only flags. With null edit-part metadata, an empty builder is returned.
        /// </summary>
        private static RepresentationInformationBuilder CreateRepresentationInformationBuilder(
            bool allFieldsAsDisabled, DataStructure metadataAsDataStructure, DataEditPart metadataDataEditPart)
        {
            RepresentationInformationBuilder retVal = new RepresentationInformationBuilder();

            // Starts with an empty dictionary so that, without structure metadata, every later
            // lookup simply misses and no field is marked read-only.
            Dictionary<string, DataStructureField> structureFieldsDict = new Dictionary<string, DataStructureField>();
            if (metadataAsDataStructure != null)
            {
                // ToDictionary throws ArgumentException if two structure fields share a name.
                structureFieldsDict = metadataAsDataStructure.Fields.ToDictionary(f => f.Name);
            }

            if (metadataDataEditPart != null)
            {
                foreach (DataEditPartField editPartField in metadataDataEditPart.Fields)
                {
                    // Fields with Hidden visibility are skipped entirely and get no hidden,
                    // disabled or read-only entry.
                    if (editPartField.Visibility == Renlarex.Shared.RealTimeData.Common.Enumerations.Visibility.Hidden)
                    {

                        continue;

                    }

                    // Any visibility value other than Visible or Hidden puts the field on the
                    // hidden list. The field still goes through the disabled and read-only checks
                    // below.
                    if (editPartField.Visibility != Renlarex.Shared.RealTimeData.Common.Enumerations.Visibility.Visible)
                    {
                        retVal.AddHiddenFields(editPartField.Name);
                    }
                    if (allFieldsAsDisabled || editPartField.IsDisabled)
                    {
                        // This one field name is never put on the disabled list, not even when
                        // allFieldsAsDisabled is true.
                        if (string.CompareOrdinal(editPartField.Name, "XXXXXIstAbschlussEndgueltig") != 0)
                        {
                            retVal.AddDisabledFields(editPartField.Name);
                        }
                    }

                    DataStructureField structureField;
                    // A field is marked read-only only when a structure field of the same name
                    // exists and has IsReadOnly set.
                    if (structureFieldsDict.TryGetValue(editPartField.Name, out structureField))
                    {
                        if (structureField != null && structureField.IsReadOnly)
                            retVal.AddReadOnlyFields(editPartField.Name);
                    }
                }

            }

            return retVal;
        }

    }
}
namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper
{
    /// <summary>
    /// Shared helpers for entry handling: position selection, header copying, message reporting,
    /// masking and parameter parsing.
    /// </summary>
    internal static class ErfassungsHelper
    {

        internal static BelegPosition GetSelectedBelegPosition(Beleg beleg)
        {
            // Returns the first position whose bag has IsSelected true and does not have IsDeleted
            // true. A missing IsDeleted counts as not deleted, and null is returned when no
            // position qualifies.
            var retVal = beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]) && (!p.Bag.ExistParameter("IsDeleted") || !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));
            return retVal;
        }

        /// <summary>
        /// Copies only the UUID and the last-updated value, so the target takes on the source's
        /// identity without touching its fields.
        /// </summary>
        internal static void CopyHeader(DataContainer source, DataContainer target)
        {
            target.UuidValue = source.UuidValue;
            target.LastUpdated = source.LastUpdated;
        }

        /// <summary>
        /// A single message is returned as it is. Otherwise up to eight messages are prefixed with
        /// "-&gt; " and joined by newlines, and "und weitere" is added on its own line when more
        /// exist. With ten messages, that gives eight lines plus the trailer. An empty list returns
        /// an empty string, and a null list throws.
        /// </summary>
        public static string GetInfoMessageSummary(IList<string> infoMessageList)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            if (infoMessageList.Count == 1)
            {
                return infoMessageList[0];
            }
            else
            {
                for (int i = 0; i < Math.Min(8, infoMessageList.Count); i++)
                {
                    if (i > 0) sb.Append(System.Environment.NewLine);
                    sb.AppendFormat("-> {0}", infoMessageList[i]);

                }
                if (infoMessageList.Count > 8)
                {
                    sb.Append(System.Environment.NewLine);
                    sb.Append("und weitere");
                }
                return sb.ToString();
            }
        }
        /// <summary>
        /// Adds at most one message, chosen in the order errors, then warnings, then info messages.
        /// Null arguments are treated as empty. When nothing applies, neither the messages nor the
        /// status change, so the status set by the caller stays in place. The count shown for
        /// errors and warnings is errors.Count.
        /// </summary>
        public static void AppendErrorsToResponse(DataServiceExecuteResponse response, ApplicationStateInfo errors
            , IList<string> infoMessageList)
        {
            if (errors == null)
                errors = new ApplicationStateInfo();

            if (infoMessageList == null)
                infoMessageList = new List<string>();
            if (errors.NumberOfErrors > 0)
            {
                response.Messages.Add(new DataActionResultMessage()
                {
                    Severity = DataActionResultMessageSeverity.Error,
                    Message = string.Format("Fehlermeldungen vorhanden. ({0})", errors.Count),
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                response.Status = DataActionResultStatus.Error;
            }
            else if (errors.NumberOfWarnings > 0)
            {
                response.Messages.Add(new DataActionResultMessage()
                {
                    Severity = DataActionResultMessageSeverity.Error,
                    Message = string.Format("Warnungen vorhanden. ({0})", errors.Count),
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                response.Status = DataActionResultStatus.OkWarning;
            }
            else if (infoMessageList.Any())
            {
                response.Messages.Add(new DataActionResultMessage()
                {
                    Severity = DataActionResultMessageSeverity.Information,
                    Message = string.Format("Meldungen vorhanden. ({0})", infoMessageList.Count),
                    MessageCode = "SERVERERROR",
                    Detail = GetInfoMessageSummary(infoMessageList),
                    StackTrace = ""
                });
                response.Status = DataActionResultStatus.OkWarning;
            }
        }

        /// <summary>
        /// Same selection and status rules as AppendErrorsToResponse, applied to a DataActionResult
        /// instead of a response.
        /// </summary>
        public static void AppendErrorsToResult(DataActionResult result, ApplicationStateInfo errors
            , IList<string> infoMessageList)
        {
            if (errors == null)
                errors = new ApplicationStateInfo();

            if (infoMessageList == null)
                infoMessageList = new List<string>();

            if (errors.NumberOfErrors > 0)
            {
                result.Messages.Add(new DataActionResultMessage()
                {
                    Severity = DataActionResultMessageSeverity.Error,
                    Message = string.Format("Fehlermeldungen vorhanden. ({0})", errors.Count),
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                result.Status = DataActionResultStatus.Error;
            }
            else if (errors.NumberOfWarnings > 0)
            {
                result.Messages.Add(new DataActionResultMessage()
                {
                    Severity = DataActionResultMessageSeverity.Error,
                    Message = string.Format("Warnungen vorhanden. ({0})", errors.Count),
                    MessageCode = "SERVERERROR",
                    Detail = errors.GetDescriptionSummary(),
                    StackTrace = ""
                });
                result.Status = DataActionResultStatus.OkWarning;
            }
            else if (infoMessageList.Any())
            {
                result.Messages.Add(new DataActionResultMessage()
                {
                    Severity = DataActionResultMessageSeverity.Information,
                    Message = string.Format("Meldungen vorhanden. ({0})", infoMessageList.Count),
                    MessageCode = "SERVERERROR",
                    Detail = GetInfoMessageSummary(infoMessageList),
                    StackTrace = ""
                });
                result.Status = DataActionResultStatus.OkWarning;
            }
        }

        /// <summary>
        /// Diese Methode ersetzt in einem String die angegebenen Zeichen durch die jeweiligen HTML-Masken.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string MaskiereText(string input, bool demaskieren)
        {
            // Passing null selects the default characters ':', '=', '{' and '}'.
            return MaskiereText(input, demaskieren, null);
        }
        /// <summary>
        /// Diese Methode ersetzt in einem String die angegebenen Zeichen durch die jeweiligen HTML-Masken.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string MaskiereText(string input, bool demaskieren, List<char> chars)
        {
            // Each character is masked as "$xx" plus its code padded to at least four digits plus
            // "xx$". For example, ':' (code 58) becomes "$xx0058xx$", and with demaskieren true
            // that mask turns back into ':'. A null or empty input gives an empty string.
            try
            {
                if (chars == null)
                    chars = new List<char>() { ':', '=', '{', '}' };

                string masksTemplate = "$xx____xx$";
                string ergebnis = string.Empty;
                if (!string.IsNullOrEmpty(input))
                    ergebnis = string.Copy(input);


                // Characters are processed in list order, and each replacement runs over the
                // result of the previous one. A custom list containing '$', 'x' or digits would
                // therefore also alter masks inserted earlier.
                foreach (char c in chars)
                {
                    int intC = Convert.ToInt32(c);
                    string maske = intC.ToString("0000");
                    if (demaskieren)
                    {
                        // Masken durch Zeichen
                        ergebnis = ergebnis.Replace(masksTemplate.Replace("____", maske), c.ToString());
                    }
                    else
                    {
                        // Zeichen durch Masken
                        ergebnis = ergebnis.Replace(c.ToString(), masksTemplate.Replace("____", maske));
                    }
                }

                return ergebnis;

            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }

        }
        /// <summary>
        /// Splits input on the delimiter and trims leading spaces from each segment. It takes the
        /// first segment that starts with argument, so a shorter argument can match a longer key.
        /// The value begins two characters after the argument name. For "A;NurLesen:=1" with
        /// "NurLesen" and ';', it returns "1". Returns null when no segment matches. A null input,
        /// or a matching segment shorter than the name plus two, throws; the exception is logged
        /// and rethrown.
        /// </summary>
        public static string GetParameter(string input, string argument, char delimiter)
        {
            try
            {
                string[] splittedQueries = input.Split(delimiter);
                if (splittedQueries.Length != 0)
                {
                    foreach (string query in splittedQueries)
                    {
                        bool isQuoted = false;
                        string currentQuery = query.TrimStart(' ');

                        if (currentQuery.StartsWith(argument))
                        {
                            string value = currentQuery.Substring(argument.Length + 2);
                            // A value counts as quoted only if it has at least two characters and
                            // both starts and ends with a double quote.
                            if (value.Length > 1)
                            {
                                if (value.StartsWith(Convert.ToString('"')) && value.EndsWith(Convert.ToString('"')))
                                    isQuoted = true;
                            }

                            if (isQuoted)
                            {
                                // Doubled quotes are collapsed before the outer quotes are
                                // removed. For example, "a""b" becomes "a"b" and then a"b.
                                value = value.Replace(Convert.ToString('"') + Convert.ToString('"'), Convert.ToString('"'));
                                if (value.StartsWith(Convert.ToString('"')) && value.EndsWith(Convert.ToString('"')))
                                    value = value.Substring(1, value.Length - 2);
                            }


                            return value;
                        }
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper
{
    /// <summary>
    /// Carries out data-service methods for the price-origin entry dialog.
    /// </summary>
    public static class PreisherkunftErfassungsHelper
    {
        /// <summary>
        /// "Test" and "abaKonditionenTest" only run a round-trip conversion of the request data and
        /// skip the open path. The open method loads the entry from the request parameters.
        /// "Cancel", "Save" and every other name throw NotImplementedException. Every exception is
        /// logged and rethrown.
        /// </summary>
        public static DataContainer ExecutePreisherkunftErfassungMethod(PreisherkunftErfassungsManager manager, DataServiceExecuteRequest request
            , ref string fieldNameErrors)
        {
            string utidPrw = string.Empty;
            ApplicationStateInfo errors = new ApplicationStateInfo();
            IList<string> infoMessageList = new List<string>();
            bool isCurrentObjectDirty = false;
            bool isTestMethod = false;
            PreisherkunftErfassungDataContainer preisherkunftErfassungDataContainer = null;
            PreisherkunftErfassung preisherkunftErfassung = null;
            try
            {
                switch (request.MethodName)
                {
                    case "Test":
                    case "abaKonditionenTest":
                        {
                            // The conversion still runs before isTestMethod is set, so a container
                            // that fails to convert surfaces as an exception.
                            PreisherkunftErfassungDataContainer dc = new PreisherkunftErfassungDataContainer(request.Data);
                            var preisherkunftErfassungReturn = PreisherkunftErfassungDataContainer.FromDataContainer(manager.Mandant, dc);
                            isTestMethod = true;
                            break;
                        }
                    case "BelnetorKonditionenPreisherkunftOpenDataEditPart":
                        break;

                    case "Cancel":
                    case "Save":
                        throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
                    default:
                        throw new NotImplementedException("Die Methode '" + request.MethodName + "' ist nicht implementiert.");
                }

                if (!isTestMethod)
                {
                    // The dirty flag comes from the incoming request data, not from the freshly
                    // opened container, and feeds the representation step below.
                    if (request.Data.ContainsField("IsDirty"))
                        if (Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToBoolean(request.Data["IsDirty"]))
                            isCurrentObjectDirty = true;


                    // ExecuteOpenPreisherkunft replaces this instance through the ref parameter;
                    // if it throws, no response is built.
                    preisherkunftErfassung = new PreisherkunftErfassung()
                    {
                    };
                    preisherkunftErfassungDataContainer = ExecuteOpenPreisherkunft(request, ref preisherkunftErfassung);

                    // Errors and info messages collected on the manager are copied into the local
                    // lists so that they reach the response.
                    if(manager.Errors.Count > 0)
                        manager.Errors.CopyTo(errors);
                    if (manager.InfoMessageList.Any())
                        infoMessageList.AddRange(manager.InfoMessageList);
                }

                // On the test path the entry stays null, so no representation information is set.
                if (preisherkunftErfassung != null)
                    PreisherkunftRepresentationHelper.SetRepresentationInformation(preisherkunftErfassung, preisherkunftErfassungDataContainer,
                        true, false, isCurrentObjectDirty);

                // With a row UUID present, focus goes to the "Bezeichnung" column of that row in
                // PreisherkunftCollection. Guid.Parse throws if the text is not a GUID.
                if (!string.IsNullOrEmpty(utidPrw))
                {
                    RepresentationInformationTagsManager representationInformationTagsManager = new RepresentationInformationTagsManager(preisherkunftErfassungDataContainer);
                    representationInformationTagsManager.SetFocusedCellParams.Add(
                        new SetFocusedCellParam
                        {
                            FocusedFieldname = "PreisherkunftCollection",
                            FocusedUUID = Guid.Parse(utidPrw),
                            FocusedColumnname = "Bezeichnung"
                        }
                    );
                    representationInformationTagsManager.Build(preisherkunftErfassungDataContainer);
                }
                DataServiceExecuteResponse response;
                // Without an opened container, as on the test path, the response carries the
                // request's own data back.
                if (preisherkunftErfassungDataContainer == null)
                {
                    response = new DataServiceExecuteResponse(request.Data);
                }
                else
                {
                    response = new DataServiceExecuteResponse(preisherkunftErfassungDataContainer);
                }
                // OkWarning is the starting status; AppendErrorsToResponse overrides it only when
                // it adds a message.
                response.Status = DataActionResultStatus.OkWarning;

                ErfassungsHelper.AppendErrorsToResponse(response, errors, infoMessageList);

                return response;
            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the "SubAction" named parameter, which is null when absent, and gets the entry
        /// JSON and the NurLesen flag from it. It deserializes the JSON and returns the entry as a
        /// data container, while the deserialized object goes back through the ref parameter.
        /// </summary>
        private static PreisherkunftErfassungDataContainer ExecuteOpenPreisherkunft(DataServiceExecuteRequest request, ref PreisherkunftErfassung preisherkunftErfassungReturn)
        {
            try
            {
                string preisherkunftsParams = request.NamedParameters.FirstOrDefault(p => p.Name == "SubAction")?.Value;
                string preisherkunftErfassungJson = request.NamedParameters.FirstOrDefault(p => p.Name == "SubAction")?.Value.FormatUnQuoted();

                if (!string.IsNullOrEmpty(preisherkunftsParams))
                {
                    // Masks are turned back into characters before the string is parsed for its
                    // keys.
                    preisherkunftsParams = ErfassungsHelper.MaskiereText(preisherkunftsParams, true);
                }


               PreisherkunftErfassung preisherkunftErfassung = null;
                string nurLesenS;

                // Strings longer than 32767 characters are parsed by ErfassungsHelper.GetParameter
                // with ';' as delimiter, and shorter or null strings by Expression.GetParameter.
                if (preisherkunftsParams?.Length > 32767)
                {
                    preisherkunftErfassungJson = ErfassungsHelper.GetParameter(preisherkunftsParams, "BelnetorKonditionenPreisherkunftJson", ';');
                    string benutzer = ErfassungsHelper.GetParameter(preisherkunftsParams, "Benutzer", ';');
                    nurLesenS = ErfassungsHelper.GetParameter(preisherkunftsParams, "NurLesen", ';');
                }
                else
                {
                    preisherkunftErfassungJson = Expression.GetParameter(preisherkunftsParams, "BelnetorKonditionenPreisherkunftJson", null);
                    string benutzer = Expression.GetParameter(preisherkunftsParams, "Benutzer", null);
                    nurLesenS = Expression.GetParameter(preisherkunftsParams, "NurLesen", null);
                }
                if (!string.IsNullOrEmpty(preisherkunftErfassungJson))
                {
                    // JsonConvert throws on malformed JSON, and the literal "null" deserializes to
                    // null.
                    preisherkunftErfassung = JsonConvert.DeserializeObject<PreisherkunftErfassung>(preisherkunftErfassungJson);
                }

                // A missing or null entry ends the call with OfficeLineException 25020.
                if (preisherkunftErfassung == null)
                {
                    preisherkunftErfassung = new PreisherkunftErfassung() { Beleg = "<Beleg>", Position = "<Position>" };
                    throw new OfficeLineException(25020, "PreisherkunftItem Erfassung nicht vorhanden.");
                }

                // The NurLesen parameter overrides the flag from the JSON only when the parameter
                // is present and non-empty.
                if (!string.IsNullOrEmpty(nurLesenS))
                {
                    bool nurLesen = ConversionHelper.ToBoolean(nurLesenS);
                    if (preisherkunftErfassung.NurLesen != nurLesen)
                        preisherkunftErfassung.NurLesen = nurLesen;
                }

                var preisherkunftErfassungDc = PreisherkunftErfassungDataContainer.ToDataContainer(preisherkunftErfassung);

                // When the container has no UUID or a different one, the request's UUID and
                // last-updated value are copied onto it so the response matches the requested
                // object.
                if (string.IsNullOrWhiteSpace(preisherkunftErfassungDc.UuidValue) || preisherkunftErfassungDc.UuidValue != request.Data.UuidValue)
                    ErfassungsHelper.CopyHeader(request.Data, preisherkunftErfassungDc);

                // A freshly opened container is reported as not dirty.
                if (preisherkunftErfassungDc.ContainsField("IsDirty") && preisherkunftErfassungDc.GetValue<bool>("IsDirty"))
                    preisherkunftErfassungDc["IsDirty"] = false;

                preisherkunftErfassungReturn = preisherkunftErfassung;

                return preisherkunftErfassungDc;
            }
            catch (Exception ex)
            {
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Serializes the entry's PreisherkunftCollection with Json.NET and stores the text in
        /// PreisherkunftListSaveJson. A null collection is stored as the text "null".
        /// </summary>
        internal static void SetPreisherkunftJson(PreisherkunftErfassung preisherkunftErfassung)
        {
            // json block
            string preisherkunftJson = JsonConvert.SerializeObject(preisherkunftErfassung.PreisherkunftCollection);
            preisherkunftErfassung.PreisherkunftListSaveJson = preisherkunftJson;
        }
    }
}
