/*
 * Abstract base for proxies that hold a mandant, a DataContainer, a list of disabled fields and an
 * error state. Its static helpers move data between a business object and a container. They use
 * reflection and build each field name as a prefix plus the property name, so the same prefix must
 * be used in both directions. Other helpers move user-defined fields in both directions,
 * converting each by its type code. ClientInfosToContainer and ContainerToClientInfos copy the
 * client flags ($uuid, IsDirty, IsTemporarySaved, IsSelected, IsDeleted, LagerassistentGuid)
 * between a dictionary or ParameterBag and the container. Each instance overload calls its static
 * overload with Container.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Sage100.RealTimeData.Helper;
using DataServiceHelper = belnetor.Sage100.RealTimeData.DataServices.DataServiceHelper;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace belnetor.Sage100.RealTimeData
{
    public abstract class ProxyBase
    {
        #region Progreties
        /// <summary>
        /// Stays null when the parameterless constructor is used.
        /// </summary>
        private readonly Mandant _mandant;
        /// <summary>
        /// The field initialiser gives every proxy a container. The (container, mandant)
        /// constructor replaces it with the one passed in, even if that one is null.
        /// </summary>
        private readonly DataContainer _container = new DataContainer();
        private readonly string _disabledFieldList = string.Empty;
        private ApplicationStateInfo _errors = new ApplicationStateInfo();

        #endregion Progreties

        #region Constructors

        /// <summary>
        /// Leaves Mandant null and keeps the default empty container.
        /// </summary>
        protected ProxyBase()
        {

        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="container"></param>
        /// <param name="mandant"></param>
        protected ProxyBase(DataContainer container, Mandant mandant)
        {
            _container = container;
            _mandant = mandant;
        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant"></param>
        protected ProxyBase(Mandant mandant)
        {
            _mandant = mandant;
            _container = new DataContainer();
        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="disabledFieldList"></param>
        protected ProxyBase(Mandant mandant, string disabledFieldList)
            : this(mandant)
        {
            _disabledFieldList = disabledFieldList;
        }
        #endregion Constructors

        #region Properties

        public Mandant Mandant => _mandant;

        public DataContainer Container => _container;

        public string DisabledFieldList => _disabledFieldList;

        /// <summary>
        /// The key array is stored in Container.KeyValue as one encoded value. DataServiceHelper
        /// does both the encoding and the decoding, so it alone sets the format.
        /// </summary>
        public string[] Keys
        {
            get { return DataServiceHelper.DecodeKeys(Container.KeyValue); }
            set { Container.KeyValue = DataServiceHelper.EncodeKeys(value); }
        }

        #endregion Properties

        #region Methods


        /// <summary>
        /// A null or empty name throws ArgumentNullException before the container is touched.
        /// </summary>
        public static void SetChildProperty(string propertyName, DataContainerSet value, DataContainer container)
        {

            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException(nameof(propertyName));
            container.SetChild(value, propertyName);

        }
        public void SetChildProperty(string propertyName, DataContainerSet value)
        {
            SetChildProperty(propertyName, value, Container);

        }

        /// <summary>
        /// Returns null when the child is missing or is not a DataContainerSet. A null or empty
        /// name throws.
        /// </summary>
        public static DataContainerSet GetChildProperty(string propertyName, DataContainer container)
        {
            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException(nameof(propertyName));

            return container.ContainsChild(propertyName) ? container.GetChild(propertyName) as DataContainerSet : null;
        }

        public DataContainerSet GetChildProperty(string propertyName)
        {
            return GetChildProperty(propertyName, Container);
        }

        /// <summary>
        /// Copies only the properties that HelperFunctions.IsPropertySimpleType accepts. For
        /// example, with prefix "P_", property Artikel goes to field "P_Artikel". Existing fields
        /// are overwritten and new ones are added through SetFieldValue.
        /// </summary>
        public static void ObjectToContainer(object bussinessObject, DataContainer container, string metadataFieldsPrefix, PropertyInfo[] boProperties)
        {
            boProperties.ToList().ForEach(p =>
            {
                if (HelperFunctions.IsPropertySimpleType(p))
                    SetFieldValue(p.Name, HelperFunctions.GetPropValue(p, bussinessObject), metadataFieldsPrefix, container);
            });
        }

        /// <summary>
        /// SetzeFeldWert
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="value"></param>
        /// <param name="metadataFieldsPrefix"></param>
        public static void SetFieldValue(string fieldName, object value, string metadataFieldsPrefix, DataContainer container)
        {
            // Assigns through the indexer when the field already exists and uses Fill only for new
            // fields.
            var name = metadataFieldsPrefix + fieldName;

            if (container.ContainsField(name))
                container[name] = value;
            else
                container.Fill(name, value);
        }

        /// <summary>
        /// Converts the value to the property's type, with Nullable&lt;T&gt; unwrapped to T. A
        /// failed conversion throws InvalidOperationException, which is logged and then rethrown to
        /// the caller. A null or read-only property is only logged as a warning.
        /// </summary>
        private static void SetPropValue(object bObject, PropertyInfo prop, object propValue)
        {
            if (prop != null && prop.CanWrite)
            {
                try
                {
                    var t = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
                    if (!TryConvert(propValue, t, out var converted))
                        throw new InvalidOperationException(
                            $"Konvertierung fehlgeschlagen: Property '{prop.Name}', " +
                            $"Wert '{propValue}', Typ '{prop.PropertyType.Name}'");

                    prop.SetValue(bObject, converted);

                }
                catch (Exception e)
                {
                    TraceLog.LogException(e);

                    throw;
                }
            }
            else
            {
                // The null-conditional is needed because this branch also runs when prop is null.
                TraceLog.LogWarning($"Readonly Property {prop?.Name} konnte in {bObject.GetType().Name} nicht geschrieben werden.");
            }
        }

        /// <summary>
        /// Sets only the writable properties whose prefixed field exists in the container. An
        /// exception from SetPropValue stops the loop, so the properties after it keep their old
        /// values.
        /// </summary>
        public static void ContainerToObject(DataContainer container, PropertyInfo[] properties, object bObject, string metadataFieldPrefix)
        {
            properties.ToList().ForEach(p =>
            {
                if (p.CanWrite && container.ContainsField(metadataFieldPrefix + p.Name))
                {
                    SetPropValue(bObject, p, GetFieldValue(p.Name, metadataFieldPrefix, container));
                }
            });
        }

        /// <summary>
        /// Returns null for a missing field, so callers can't tell a missing field from a field
        /// that holds null.
        /// </summary>
        private static object GetFieldValue(string fieldName, string metadataFieldsPrefix, DataContainer container)
        {
            var name = metadataFieldsPrefix + fieldName;

            return container.ContainsField(name) ? container[name] : null;
        }
        /// <summary>
        /// Returns true with result null for null, DBNull or a blank string, so those inputs clear
        /// the target instead of failing. The pattern `(result = x) != null` stores the parsed
        /// value and is always true, because the boxed value is never null.
        /// </summary>
        private static bool TryConvert(object input, Type targetType, out object result)
        {
            result = null;

            if (input == null || input == DBNull.Value)
                return true;

            var t = Nullable.GetUnderlyingType(targetType) ?? targetType;
            string s = input.ToString();

            if (string.IsNullOrWhiteSpace(s))
                return true;

            if (t == typeof(long))
            {
                // A bool becomes -1 for true and 0 for false, the same numbers this class uses for
                // flags elsewhere.
                if (input is bool b) { result = b ? -1L : 0L; return true; }
                return long.TryParse(s, out var l) ? (result = l) != null : false;
            }

            // int.TryParse with no culture argument uses the current culture.
            if (t == typeof(int))
                return int.TryParse(s, out var i) ? (result = i) != null : false;

            // The input is turned into text with the invariant culture and parsed with
            // NumberStyles.Any. The comma is then a thousands separator, so "1,234.5" becomes
            // 1234.5.
            if (t == typeof(decimal))
                return decimal.TryParse(Convert.ToString(input, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Any,
                                        System.Globalization.CultureInfo.InvariantCulture, out var d)
                       ? (result = d) != null : false;

            if (t == typeof(double))
                return double.TryParse(Convert.ToString(input, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Any,
                                       System.Globalization.CultureInfo.InvariantCulture, out var dbl)
                       ? (result = dbl) != null : false;

            // Accepts "true" or "false" in any case, "1" or "-1" as true and "0" as false. Any
            // other text, such as "yes", fails.
            if (t == typeof(bool))
            {
                if (bool.TryParse(s, out var b2)) { result = b2; return true; }
                if (s == "1" || s == "-1") { result = true; return true; }
                if (s == "0") { result = false; return true; }
                return false;
            }

            // Dates are parsed with the current culture, unlike the decimal and double branches.
            if (t == typeof(DateTime))
                return DateTime.TryParse(s, System.Globalization.CultureInfo.CurrentCulture,
                                         System.Globalization.DateTimeStyles.None, out var dt)
                       ? (result = dt) != null : false;

            // A numeric text such as "2" becomes the enum value with that number, even if no
            // member has it. Any other text is matched to a member name, ignoring case.
            if (t.IsEnum)
            {
                string text = input.ToString().Trim();

                // 1) numeric enum (auch im String)
                if (long.TryParse(text, System.Globalization.NumberStyles.Integer,
                                  System.Globalization.CultureInfo.InvariantCulture, out var numVal))
                {
                    var underlying = Enum.GetUnderlyingType(t);
                    // Convert.ChangeType is outside the try. A number too large for the enum's
                    // underlying type throws OverflowException instead of returning false.
                    var numConverted = Convert.ChangeType(numVal, underlying, System.Globalization.CultureInfo.InvariantCulture);
                    result = Enum.ToObject(t, numConverted);
                    return true;
                }

                // 2) string enum (case-insensitive)
                try
                {
                    result = Enum.Parse(t, text, ignoreCase: true);
                    return true;
                }
                catch
                {
                    return false;
                }
            }

            if (t == typeof(Guid))
                return Guid.TryParse(s, out var g) ? (result = g) != null : false;

            // Any other target type goes through Convert.ChangeType with the invariant culture.
            // Any exception there gives false.
            try
            {
                result = Convert.ChangeType(input, t, System.Globalization.CultureInfo.InvariantCulture);
                return true;
            }
            catch
            {
                return false;
            }
        }

        #region User Fields

        public void UserFieldsToContainer(UserDefinedFieldsCollection userFields, string praefix)
        {
            UserFieldsToContainer(userFields, praefix, Container);
        }

        /// <summary>
        /// UserFieldsToContainer
        /// </summary>
        /// <param name="userFields"></param>
        /// <param name="praefix"></param>
        /// <param name="container"></param>
        public static void UserFieldsToContainer(UserDefinedFieldsCollection userFields, string praefix, DataContainer container)
        {
            if (userFields == null)
                return;

            userFields.ForEach(up =>
            {
                switch (up.Type)
                {
                    case UserDefinedFieldTypEnum.Dt:
                        container.Fill(praefix + up.Field, up.Value.ToNullableDateTime());
                        break;
                    case UserDefinedFieldTypEnum.Bl:
                        if (up.Value == null)
                            container.Fill(praefix + up.Field, up.Value);
                        else
                            container.Fill(praefix + up.Field, up.Value.ToBoolean());
                        break;
                    default:
                        if ((up.Type == UserDefinedFieldTypEnum.Bj || up.Type == UserDefinedFieldTypEnum.Bm) && up.Value != null && up.Value != DBNull.Value)
                            container.Fill(praefix + up.Field, Convert.ToString(up.Value));
                        else
                            container.Fill(praefix + up.Field, up.Value);
                        break;
                }
            });
        }

        public void UserFieldsToObject(UserDefinedFieldsCollection userFields, string praefix)
        {
            UserFieldsToObject(userFields, praefix, Container);
        }

        /// <summary>
        /// UserFieldsToObject
        /// </summary>
        /// <param name="userFields"></param>
        /// <param name="praefix"></param>
        /// <param name="container"></param>
        public static void UserFieldsToObject(UserDefinedFieldsCollection userFields, string praefix, DataContainer container)
        {
            if (userFields == null)
                return;

            userFields.ForEach(up =>
            {
                if (container.ContainsField(praefix + up.Field) && !(Convert.IsDBNull(container[praefix + up.Field])))
                {
                    if (container[praefix + up.Field] == null)
                        up.Value = DBNull.Value;
                    else
                    {
                        switch (up.Type)
                        {
                            case UserDefinedFieldTypEnum.Bl:
                                // Booleans are stored as short -1 for true and 0 for false.
                                up.Value = Convert.ToBoolean(container[praefix + up.Field]) ? (short)-1 : (short)0;
                                break;
                            case UserDefinedFieldTypEnum.Dt:
                                // DateTime.MinValue is treated as "no date" and stored as DBNull.
                                if (container[praefix + up.Field] == null || Convert.ToDateTime(container[praefix + up.Field]) == DateTime.MinValue)
                                    up.Value = DBNull.Value;
                                else
                                    up.Value = container[praefix + up.Field].ToNullableDateTime();
                                break;
                            // Bj and Bm come back as Int16 and Int32, turning the strings written
                            // by UserFieldsToContainer back into numbers.
                            case UserDefinedFieldTypEnum.Bj:
                                up.Value = container[praefix + up.Field].ToInt16();
                                break;
                            case UserDefinedFieldTypEnum.Bm:
                                up.Value = container[praefix + up.Field].ToInt32();
                                break;
                            case UserDefinedFieldTypEnum.Mn:
                                //wenn das Feld den Inhalt NULL hat und eine Decimal ist, muss der UserDefinedFields auf NULL gesetzt werden
                                if (container[praefix + up.Field] == null)
                                    up.Value = null;
                                else if (Renlarex.Core.Tools.ConversionHelper.ToDecimal(container[praefix + up.Field]) == 0)
                                    up.Value = Renlarex.Core.Tools.ConversionHelper.ToDecimal(0.ToString("0.0000"));
                                else
                                    up.Value = container[praefix + up.Field].ToDecimal();
                                break;
                            case UserDefinedFieldTypEnum.Bb:
                                up.Value = Conversion.ToString(container[praefix + up.Field], false);
                                break;
                            default:
                                up.Value = container[praefix + up.Field];
                                break;
                        }
                    }
                }
            });
        }

        #endregion User Fields

        #region ClientProperties as ParameterBag

        /// <summary>
        /// ClientInfosToContainer
        /// </summary>
        /// <param name="parameters"></param>
        /// <param name="container"></param>
        public static void ClientInfosToContainer(Dictionary<string, object> parameters, DataContainer container)
        {
            if (parameters == null)
                parameters = new Dictionary<string, object>();

            if (parameters.ContainsKey("$uuid") && !string.IsNullOrWhiteSpace(Renlarex.Core.Tools.ConversionHelper.ToString(parameters["$uuid"])))
            {
                container.UuidValue = Renlarex.Core.Tools.ConversionHelper.ToString(parameters["$uuid"]);
            }
            else
            {
                container.UuidValue = Guid.NewGuid().ToString();

                if (!parameters.ContainsKey("$uuid"))
                    parameters.Add("$uuid", container.UuidValue);
                else
                    parameters["$uuid"] = container.UuidValue;
            }

            if (parameters.ContainsKey("IsDirty"))
            {
                container["IsDirty"] = Convert.ToBoolean(parameters["IsDirty"]);
            }
            else
            {
                container["IsDirty"] = false;
                parameters.Add("IsDirty", false);
            }

            if (parameters.ContainsKey("IsTemporarySaved"))
            {
                container["IsTemporarySaved"] = Convert.ToBoolean(parameters["IsTemporarySaved"]);
            }
            else
            {
                container["IsTemporarySaved"] = false;
                parameters.Add("IsTemporarySaved", false);
            }

            if (parameters.ContainsKey("IsSelected"))
            {
                container["IsSelected"] = Convert.ToBoolean(parameters["IsSelected"]);
            }
            else
            {
                container["IsSelected"] = false;
                parameters.Add("IsSelected", false);
            }

            if (parameters.ContainsKey("IsDeleted"))
            {
                var isDeleted = Convert.ToBoolean(parameters["IsDeleted"]);
                // IsDeleted only sets the container state to Deleted when it is true; false leaves
                // the state as it was. The IsDeleted field is written only when the key is
                // missing.
                if (isDeleted)
                    container.State = DataContainerState.Deleted;
            }
            else
            {
                container["IsDeleted"] = false;
                parameters.Add("IsDeleted", false);
            }

            if (parameters.ContainsKey(AppDesignerConstants.LagerassistentGuid))
            {
                container[AppDesignerConstants.LagerassistentGuid] = Renlarex.Core.Tools.ConversionHelper.ToString(parameters[AppDesignerConstants.LagerassistentGuid]);
            }
            else
            {
                container[AppDesignerConstants.LagerassistentGuid] = string.Empty;
                parameters.Add(AppDesignerConstants.LagerassistentGuid, string.Empty);
            }
        }

        /// <summary>
        /// ClientInfosToContainer
        /// </summary>
        /// <param name="bag"></param>
        /// <param name="container"></param>
        public static void ClientInfosToContainer(ParameterBag bag, DataContainer container)
        {

            if (bag == null)
                bag = new ParameterBag();

            if (bag.ExistParameter("$uuid") && !string.IsNullOrEmpty(bag.StringValues["$uuid"]))
            {
                container.UuidValue = bag.StringValues["$uuid"];
            }
            else
            {
                container.UuidValue = Guid.NewGuid().ToString();
                bag.StringValues["$uuid"] = container.UuidValue;
            }

            if (bag.ExistParameter("IsDirty"))
                container["IsDirty"] = Convert.ToBoolean(bag.ShortValues["IsDirty"]);
            else
                container["IsDirty"] = false;

            if (bag.ExistParameter("IsTemporarySaved"))
                container["IsTemporarySaved"] = Convert.ToBoolean(bag.ShortValues["IsTemporarySaved"]);
            else
                container["IsTemporarySaved"] = false;

            if (bag.ExistParameter("IsSelected"))
                container["IsSelected"] = Convert.ToBoolean(bag.ShortValues["IsSelected"]);
            else
                container["IsSelected"] = false;

            if (bag.ExistParameter("IsDeleted"))
            {
                var isDeleted = Convert.ToBoolean(bag.ShortValues["IsDeleted"]);
                if (isDeleted)
                    container.State = DataContainerState.Deleted;
            }

            if (bag.ExistParameter(AppDesignerConstants.LagerassistentGuid))
                container[AppDesignerConstants.LagerassistentGuid] = bag.StringValues[AppDesignerConstants.LagerassistentGuid];
            else
                container[AppDesignerConstants.LagerassistentGuid] = string.Empty;
        }

        /// <summary>
        /// ContainerToClientInfos
        /// </summary>
        /// <param name="parameters"></param>
        /// <param name="dto"></param>
        public static void ContainerToClientInfos(Dictionary<string, object> parameters, DataContainer dto)
        {
            if (parameters == null)
                parameters = new Dictionary<string, object>();

            if (!parameters.ContainsKey("$uuid"))
                parameters.Add("$uuid", "");

            parameters["$uuid"] = dto.UuidValue;


            var isDirty = false;
            if (dto.ContainsField("IsDirty"))
                isDirty = Conversion.ToBoolean(dto["IsDirty"]);
            if (!parameters.ContainsKey("IsDirty"))
                parameters.Add("IsDirty", 0);
            parameters["IsDirty"] = isDirty ? (short)-1 : (short)0;

            var isTemporarySaved = false;
            if (dto.ContainsField("IsTemporarySaved"))
                isTemporarySaved = Conversion.ToBoolean(dto["IsTemporarySaved"]);
            if (!parameters.ContainsKey("IsTemporarySaved"))
                parameters.Add("IsTemporarySaved", 0);
            parameters["IsTemporarySaved"] = isTemporarySaved ? (short)-1 : (short)0;

            var isSelected = false;
            if (dto.ContainsField("IsSelected"))
                isSelected = Conversion.ToBoolean(dto["IsSelected"]);
            if (!parameters.ContainsKey("IsSelected"))
                parameters.Add("IsSelected", 0);
            parameters["IsSelected"] = isSelected ? (short)-1 : (short)0;

            var isDeleted = dto.State == DataContainerState.Deleted;
            if (!parameters.ContainsKey("IsDeleted"))
                parameters.Add("IsDeleted", 0);
            parameters["IsDeleted"] = isDeleted ? (short)-1 : (short)0;

            var lagerassistentGuid = string.Empty;
            if (dto.ContainsField(AppDesignerConstants.LagerassistentGuid))
                lagerassistentGuid = Renlarex.Core.Tools.ConversionHelper.ToString(dto[AppDesignerConstants.LagerassistentGuid]);
            if (!parameters.ContainsKey(AppDesignerConstants.LagerassistentGuid))
                parameters.Add(AppDesignerConstants.LagerassistentGuid, "");
            parameters[AppDesignerConstants.LagerassistentGuid] = lagerassistentGuid;
        }

        /// <summary>
        /// ContainerToClientInfos
        /// </summary>
        /// <param name="bag"></param>
        /// <param name="dto"></param>
        public static void ContainerToClientInfos(ParameterBag bag, DataContainer dto)
        {
            if (bag == null)
                bag = new ParameterBag();

            bag.StringValues["$uuid"] = dto.UuidValue;

            var isDirty = false;
            if (dto.ContainsField("IsDirty"))
                isDirty = Conversion.ToBoolean(dto["IsDirty"]);
            bag.ShortValues["IsDirty"] = isDirty ? (short)-1 : (short)0;

            var isTemporarySaved = false;
            if (dto.ContainsField("IsTemporarySaved"))
                isTemporarySaved = Conversion.ToBoolean(dto["IsTemporarySaved"]);
            bag.ShortValues["IsTemporarySaved"] = isTemporarySaved ? (short)-1 : (short)0;

            var isSelected = false;
            if (dto.ContainsField("IsSelected"))
                isSelected = Conversion.ToBoolean(dto["IsSelected"]);
            bag.ShortValues["IsSelected"] = isSelected ? (short)-1 : (short)0;

            var isDeleted = dto.State == DataContainerState.Deleted;
            bag.ShortValues["IsDeleted"] = isDeleted ? (short)-1 : (short)0;

            var lagerassistentGuid = string.Empty;
            if (dto.ContainsField(AppDesignerConstants.LagerassistentGuid))
                lagerassistentGuid = Renlarex.Core.Tools.ConversionHelper.ToString(dto[AppDesignerConstants.LagerassistentGuid]);
            bag.StringValues[AppDesignerConstants.LagerassistentGuid] = lagerassistentGuid;
        }

        #endregion ClientProperties

        #region Read Only Fields
        /// <summary>
        /// Marks the container ReadOnly when extensions are given and IstBearbeitbar is false. The
        /// returned string is built by DataServiceHelper.CreateRetString from fieldList.
        /// </summary>
        internal static string GetReadonlyFields(DataContainer dataContainer, DataServiceExtensionsKopfBase dataServiceExtensions)
        {
            var fieldList = new List<string>();

            if (dataServiceExtensions != null && !dataServiceExtensions.IstBearbeitbar)
                dataContainer.State = DataContainerState.ReadOnly;

            return DataServiceHelper.CreateRetString(fieldList);
        }
        #endregion

        /// <summary>
        /// Starts as a new ApplicationStateInfo and can be replaced as a whole through the setter.
        /// </summary>
        public ApplicationStateInfo Errors
        {
            get
            {
                return _errors;
            }

            set
            {
                _errors = value;
            }
        }

        #endregion Methods

    }
}
