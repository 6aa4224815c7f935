/*
 * Static helpers used around data services. They encode and decode composite keys and row versions
 * as Base64 text, build comma-separated field lists, and move ApplicationStateInfo errors into a
 * DataContainer child or another collection. They also wrap containers in success results and read
 * typed fields from a container. The methods work independently; only BuildResultContainer and
 * DisabledFieldListTemplate call other members of this class.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.Core.Data.ExtensionHelpers;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.RealTimeData.DataServices
{
    public static class DataServiceHelper
    {
        /// <summary>
        /// Each key is Base64-encoded before joining with ';', and DecodeKeys reverses this by
        /// splitting on ';' and decoding each part. A null array makes Select throw
        /// ArgumentNullException.
        /// </summary>
        public static string EncodeKeys(string[] keys)
        {
            return string.Join(";", keys.Select(x => x.Base64Encode()));
        }

        public static string[] DecodeKeys(string key)
        {
            // Null or empty input yields null rather than an empty array, so callers must check
            // for null.
            if (string.IsNullOrEmpty(key)) return null;

            // Surrounding single quotes are stripped first, so "'a;b'" becomes "a;b" before
            // splitting. Trim removes every leading and trailing quote, not just one pair.
            key = key.Trim(new[] { '\'' });
            var keys = key.Split(new[] { ';' });
            for (var i = 0; i < keys.Length; i++)
                keys[i] = Renlarex.Core.Tools.StringExtensions.Base64Decode(keys[i]);
            return keys;
        }

        public static string CreateRetString(List<string> intFieldlist)
        {
            var retStr = string.Empty;
            if (intFieldlist.Count > 0)
            {
                var tmpFieldlist = new List<string>();
                // The Where is evaluated lazily against tmpFieldlist as it grows, so only the
                // first occurrence of each value is kept, in its original order: ["A", "B", "A"]
                // gives "A,B".
                foreach (var i in intFieldlist.Where(e => !tmpFieldlist.Contains(e)))
                    tmpFieldlist.Add(i);
                retStr = string.Join(",", tmpFieldlist);
            }

            return retStr;
        }

        #region VersionStampHelper-Methods
        public static string RowVersionToVersionStamp(decimal rowVersion)
        {
            // Invariant culture keeps the decimal separator as '.', so the stamp reads back the
            // same whatever the server locale.
            return rowVersion.ToString(CultureInfo.InvariantCulture).Base64Encode();
        }

        public static decimal VersionStampToRowVersion(string versionStamp)
        {
            decimal rowVersion;

            if (versionStamp != null)
            {
                // NumberStyles.Any with invariant culture reads back what RowVersionToVersionStamp
                // wrote. A null stamp, or text that does not parse as a number, yields zero.
                if (decimal.TryParse(Renlarex.Core.Tools.StringExtensions.Base64Decode(versionStamp), NumberStyles.Any, CultureInfo.InvariantCulture, out rowVersion)) return rowVersion;
            }

            return decimal.Zero;
        }
        #endregion

        #region ErrorsCollection

        public static void ErrorsAndWarningsToContainer(ApplicationStateInfo errors, DataContainer container)
        {
            var trackErrorsColl = new AppErrorsUntidy();

            // Nothing is written when errors is null or empty, so the container gets no "Errors"
            // child in that case.
            if (errors != null && errors.Count > 0)
            {
                foreach (var err in errors)
                {
                    var errItem = new AppErrorUntidy(err);
                    var ecDescOL = err.Description;
                    errItem.Description = ecDescOL;
                    trackErrorsColl.Add(errItem);
                }

                container.SetChild(trackErrorsColl, "Errors");
            }
        }

        /// <summary>
        /// Adds one item to errors, which must not be null: Warning severity when isWarning is set,
        /// otherwise Error.
        /// </summary>
        public static void ErrorMessageAddToObject(ApplicationStateInfo errors, string message, bool isWarning)
        {
            // 103443 - Fehlermeldung in die ErrorsCollection schreiben
            var osi = isWarning ? new ApplicationStateInfoItem(ApplicationStateSeverity.Warning) : new ApplicationStateInfoItem(ApplicationStateSeverity.Error);

            osi.Description = message;
            errors.Add(osi);
        }

        /// <summary>
        /// Copies every item from errors into objectErrors in order. A null errors is ignored, but
        /// objectErrors must not be null.
        /// </summary>
        public static void AddErrorsToObjectErrorscollection(ApplicationStateInfo objectErrors, ApplicationStateInfo errors)
        {
            if (errors != null)
            {
                // Fehler in die Fehlersammlung des Objekts einfuegen
                errors.ForEach(e => objectErrors.Add(e));
            }
        }
        #endregion

        #region Container

        /// <summary>
        /// Changes the given container, adding the "Errors" child when errors is non-empty, and
        /// returns the same instance.
        /// </summary>
        public static DataContainer BuildResultContainer(DataContainer container, ApplicationStateInfo errors)
        {
            ErrorsAndWarningsToContainer(errors, container);
            return container;
        }

        /// <summary>
        /// Status is always Ok, whatever errors the container holds.
        /// </summary>
        public static DataActionResult<DataContainer> CreateSuccessResponse(DataContainer container)
        {
            var response = new DataActionResult<DataContainer>
            {
                Data = container,
                Status = DataActionResultStatus.Ok
            };
            return response;
        }
        #endregion

        /// <summary>
        /// Collects the names of fields whose Visibility is anything other than Disabled and
        /// returns them deduplicated and comma-joined through CreateRetString. No matching fields
        /// gives an empty string.
        /// </summary>
        public static string DisabledFieldListTemplate(DataEditPart metadataDataEditPart)
        {
            var resultList = new List<string>();

            foreach (var vField in metadataDataEditPart.Fields)
            {
                if (vField.Visibility != Visibility.Disabled)
                {
                    resultList.Add(vField.Name);
                }
            }

            return CreateRetString(resultList);
        }

        public static T GetProperty<T>(string propertyName, DataContainer container)
        {
            if (string.IsNullOrEmpty(propertyName))
            {
                throw new ArgumentNullException("propertyName");
            }

            var type = typeof(T);

            // Convert.ChangeType cannot target Nullable<T>, so such a T is rejected up front with
            // ArgumentOutOfRangeException.
            if (type.IsGenericType && type.GetGenericTypeDefinition().Equals(typeof(Nullable<>)))
            {
                throw new ArgumentOutOfRangeException("T", type.FullName ,"Es darf kein Nullable-Typ als generischer Datentyp angegeben werden.");
            }

            if (container.ContainsField(propertyName))
            {
                // The stored value must be convertible to T through IConvertible. A null value
                // with a value-type T makes ChangeType throw InvalidCastException.
                return (T)Convert.ChangeType(container[propertyName], typeof(T));
            }
            else if(type.Equals(typeof(string)))
            {
                // A missing field yields an empty string when T is string; any other T falls
                // through to default(T), for example 0 for int or false for bool.
                return (T)Convert.ChangeType(string.Empty, typeof(T));
            }

            return default(T);
        }
    }
}
