/*
 * Holds one user-defined field's definition and value. The Value setter turns a JsonElement into a
 * CLR value chosen by Type and stores any other value as given. The getter fills in DefaultValue
 * when a non-nullable field is empty, and it maps DBNull to null. GetValue and GetString read the
 * stored value as a typed struct or as text.
 */
using System;
using System.Text.Json;

namespace belnetor.Data
{
    public class UserDefinedField
    {
        /// <summary>
        /// May hold DBNull, a string, bool, short, int, decimal or DateTime, depending on how it
        /// was set.
        /// </summary>
        private object _value;

        public UserDefinedFieldTypEnum Type { get; set; }

        /// <summary>
        /// Field identifier, may not be empty
        /// </summary>
        public string Field { get; set; } = "";

        public string Description { get; set; }

        public int? Size { get; set; }

        /// <summary>
        /// When false, reading an empty Value runs SetDefaultValue.
        /// </summary>
        public bool Nullable { get; set; } = true;

        public bool Locked { get; set; }

        public bool Readonly { get; set; }

        public object Value
        {
            get
            {
                // The default is filled in on the first read, so an unparsable DefaultValue throws
                // InvalidCastException from this getter.
                if (_value == null && !Nullable)
                    SetDefaultValue();
                // A stored DBNull is returned as null but stays in _value, so no default is
                // applied to it.
                if (_value == DBNull.Value)
                    return null;
                return _value;
            }
            set
            {
                try
                {
                    // Only a JsonElement is converted; any other object is stored without checking
                    // it against Type.
                    if (value != null && value is JsonElement)
                    {
                        JsonElement val = (JsonElement)value;
                        switch (Type)
                        {
                            case UserDefinedFieldTypEnum.Boolean:
                                // For this type, a JSON string or other unlisted kind leaves the
                                // previous value in place.
                                if (val.ValueKind == JsonValueKind.True)
                                    _value = true;
                                if (val.ValueKind == JsonValueKind.False)
                                    _value = false;
                                if (val.ValueKind == JsonValueKind.Null)
                                    _value = null;
                                // The number -1 means true and any other integer means false, so 1
                                // gives false. A fraction or a number outside the short range
                                // throws and ends as UserDefinedFieldException.
                                if (val.ValueKind == JsonValueKind.Number)
                                    _value = val.GetInt16() == -1;
                                break;

                            case UserDefinedFieldTypEnum.Date:
                                // A string is stored first, and GetDateTime then replaces it when
                                // the text is ISO 8601. Other text stays a string and Null stays
                                // null, because those failures are swallowed; any other kind
                                // rethrows and is wrapped.
                                if (val.ValueKind == JsonValueKind.String)
                                    _value = val.GetString();
                                else if (val.ValueKind == JsonValueKind.Null)
                                    _value = null;
                                try
                                {
                                    _value = val.GetDateTime();
                                }
                                catch (Exception)
                                {
                                    if (val.ValueKind != JsonValueKind.String && val.ValueKind != JsonValueKind.Null)
                                        throw;
                                }

                                break;

                            case UserDefinedFieldTypEnum.Integer:
                                // Strings are kept as text, not parsed; numbers are read as short,
                                // so values beyond ±32767 throw and are wrapped.
                                if (val.ValueKind == JsonValueKind.String)
                                    _value = val.GetString();
                                if (val.ValueKind == JsonValueKind.Number)
                                    _value = val.GetInt16();
                                if (val.ValueKind == JsonValueKind.Null)
                                    _value = null;
                                break;

                            case UserDefinedFieldTypEnum.LongInteger:
                                if (val.ValueKind == JsonValueKind.String)
                                    _value = val.GetString();
                                // Numbers are read as int here, so values outside the int range
                                // throw and are wrapped.
                                if (val.ValueKind == JsonValueKind.Number)
                                    _value = val.GetInt32();
                                if (val.ValueKind == JsonValueKind.Null)
                                    _value = null;
                                break;

                            // Every kind other than string goes through GetDecimal, so a JSON null
                            // throws and ends as UserDefinedFieldException with the value cleared.
                            case UserDefinedFieldTypEnum.Money:
                                if (val.ValueKind == JsonValueKind.String)
                                    _value = val.GetString();
                                else
                                    _value = val.GetDecimal();
                                break;

                            case UserDefinedFieldTypEnum.Text:
                                // A JSON null gives null, and a number or boolean throws and is
                                // wrapped.
                                _value = val.GetString();
                                break;

                            default:
                                throw new NotSupportedException($"Unknown Type {this.Type} for user defined field: {this.Field}");
                        }
                    }
                    else
                        _value = value;
                }
                catch (Exception ex)
                {
                    // A failed set clears the stored value instead of keeping the old one.
                    _value = null;
                    throw new UserDefinedFieldException(this, $"failed to set value {value}");
                }
            }
        }

        public string DefaultValue { get; set; }
        public UserDefinedField Clone()
        {
            // A shallow copy: both fields share the same _value object.
            return (UserDefinedField)MemberwiseClone();
        }

        public short? ComboBoxMode { get; set; }
        public string ComboBoxSource { get; set; }



        public Nullable<T> GetValue<T>() where T : struct
        {
            if (Value == null) return null;
            if (Value is DBNull) return null;

            // A value already of type T is returned without conversion.
            if (Value is T) return (T)Value;
            try
            {
                if (typeof(T) == typeof(bool))
                {
                    // The value is converted to int and only -1 counts as true, the same rule the
                    // setter uses: a stored short -1 gives true and 1 gives false.
                    return (T)Convert.ChangeType((int)Convert.ChangeType(Value, typeof(int)) == -1, typeof(T));
                }
                if (typeof(T).IsEnum)
                {
                    // Works for integral stored values; a string makes Enum.ToObject throw, and
                    // that ends as InvalidCastException.
                    return (T)Enum.ToObject(typeof(T), Value);
                }
                // For example, a short 5 requested as int gives 5, and the text "12" as int gives
                // 12.
                return (T)Convert.ChangeType(Value, typeof(T));
            }
            catch (Exception ex)
            {
                // Any conversion failure is reported as InvalidCastException naming the field and
                // the requested type.
                throw new InvalidCastException($"UserDefinedField {this.Field} requested type {typeof(T)}");
            }
        }

        /// <summary>
        /// Parses DefaultValue by Type into _value and throws InvalidCastException when it cannot
        /// be parsed.
        /// </summary>
        private void SetDefaultValue()
        {
            switch (this.Type)
            {
                case UserDefinedFieldTypEnum.Boolean:

                    // Any non-zero integer gives true, so "1" and "-1" both give true, while text
                    // such as "true" throws.
                    if (int.TryParse(DefaultValue, out int boolVal))
                    {
                        _value = boolVal != 0;
                    }
                    else
                        throw new InvalidCastException($"UserField: {this.Field} Type: {Type}  defined as not nullable with invalid default value '{DefaultValue}'");
                    break;

                case UserDefinedFieldTypEnum.Date:

                    // DateTime.TryParse uses the current culture, so the same text can parse
                    // differently on other machines.
                    if (DateTime.TryParse(DefaultValue, out DateTime dtVal))
                    {
                        _value = dtVal;
                    }
                    else
                        throw new InvalidCastException($"UserField: {this.Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                    break;

                case UserDefinedFieldTypEnum.Integer:

                    // Only values in the short range are accepted.
                    if (short.TryParse(DefaultValue, out short shortval))
                    {
                        _value = shortval;
                    }
                    else
                        throw new InvalidCastException($"UserField {this.Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                    break;

                case UserDefinedFieldTypEnum.LongInteger:

                    if (int.TryParse(DefaultValue, out int intval))
                    {
                        _value = intval;
                    }
                    else
                        throw new InvalidCastException($"UserField {this.Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                    break;

                case UserDefinedFieldTypEnum.Money:

                    if (decimal.TryParse(DefaultValue, out decimal decval))
                    {
                        _value = decval;
                    }
                    else
                        throw new InvalidCastException($"UserField {this.Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                    break;

                case UserDefinedFieldTypEnum.Text:

                    // Any non-null text is accepted, including an empty string.
                    if (DefaultValue != null)
                    {
                        _value = DefaultValue;
                    }
                    else
                        throw new InvalidCastException($"UserField {this.Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                    break;

                default:
                    throw new NotSupportedException($"Unknown Type {this.Type} for user defined field: {this.Field}");
            }
        }

        /// <summary>
        /// Only string values come back; numbers, dates and booleans give null rather than
        /// formatted text.
        /// </summary>
        public string GetString()
        {
            if (Value == null) return null;
            if (Value is string) return Value.ToString();
            return null;
        }
    }

}
