using System;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Shared.Data
{
    /// <summary>
    /// Base class for all user defined fields available with a data connection
    /// </summary>
    public class UserDefinedField
    {
        private object _value;

        /// <summary>
        /// get/set unique name of a user defined field on a connection
        /// </summary>
        public string Field { get; set; }

        /// <summary>
        /// get/set values type for user defined field
        /// </summary>
        public UserDefinedFieldTypEnum Type { get; set; }

        /// <summary>
        /// get/set max text size for user defined filed. applies only to text fields.
        /// </summary>
        public int? Size { get; set; } = null;

        /// <summary>
        /// get/set if the field is nullable
        /// </summary>
        public bool Nullable { get; set; } = true;

        /// <summary>
        /// get/set if value is locked from change via ui
        /// </summary>
        public bool Locked { get; set; } = false;

        /// <summary>
        /// get if the user defined field is readonly, added for clarity
        /// </summary>
        public bool Readonly { get; set; } = false;

        /// <summary>
        /// get/set the value. This normally is decided via the getValue() and must be used for enum types
        /// </summary>
        public object Value
        {
            get
            {
                // user value if it exists, but also sets a default if field is not nullable and
                // it wasn't caught at read.
                if (_value == null && !Nullable)
                    SetDefaultValue();
                return _value;
            }
            set
            {
                _value = value;
            }
        }

        /// <summary>
        /// get/set the default value as a string, only used when Nullable is false. set will use this value in get if 
        /// nothing is explicetly set.
        /// </summary>
        public string DefaultValue { get; set; }

        /// <summary>
        /// make a shallow clone of the user defined field.
        /// </summary>
        /// <returns>Shallow copy of the user defined field</returns>
        public UserDefinedField Clone()
        {
            // MemberwiseClone copies the value reference, so a reference-type value is shared
            // between the clone and this field.
            var newClone = (UserDefinedField)this.MemberwiseClone();
            return newClone;
        }

        /// <summary>
        /// Get the value of a data user prop that is not null. on fail coerce type if possible
        /// </summary>
        /// <returns></returns>
        public T? GetValue<T>() where T : struct
        {
            // early exit conditions
            if (this.Value is DBNull)
                return null;
            if (this.Value == null) return null;
            if (Value is T)
                return (T)Value;

            try
            {
                if (typeof(T) == typeof(bool))
                {
                    // Only an integer value of -1 yields true; any other number, including 1,
                    // yields false. A value already stored as bool returned earlier and never
                    // reaches this conversion.
                    object _value = (bool?)((int)Convert.ChangeType(this.Value, typeof(int)) == -1);
                    if (Value == null)
                        _value = null;
                    return (T)Convert.ChangeType((_value as bool?), typeof(T));
                }
                if (typeof(T).IsEnum)
                {
                    return (T)Enum.ToObject(typeof(T), this.Value);
                }
            }
            catch (Exception)
            {
                // Every conversion failure, including Enum.ToObject rejecting a non-integral
                // value, surfaces as this one exception type naming the field and the requested
                // type.
                throw new InvalidCastException("UserDefinedField " + Field + " requested type " + typeof(T).ToString());
            }
            // Any other T the value is not already boxed as is converted when possible; if that
            // fails it returns default(T), such as 0, rather than null.
            try
            {
                return (T)Convert.ChangeType(this.Value, typeof(T));
            }
            catch (Exception)
            {
            }
            return default(T);
        }

        // internal call to set the default value if the field value is null and the field isn't nullable
        private void SetDefaultValue()
        {
            // Integer defaults are stored as Int16 and LongInteger defaults as Int32, so a default
            // of "40000" throws for Integer.
            switch (this.Type)
            {
                case UserDefinedFieldTypEnum.Boolean:
                    Int32 boolval;
                    // The boolean default must be integer text and any non-zero number becomes
                    // true, e.g. "-1" gives true and "0" gives false; "true" throws.
                    if (Int32.TryParse(this.DefaultValue, out boolval))
                        _value = boolval != 0 ? true : false;
                    else
                        throw new InvalidCastException("UserField: " + this.Field + " Type: " + this.Type.ToString() + "  defined as not nullable with invalid default value '" + this.DefaultValue + "'");
                    break;
                case UserDefinedFieldTypEnum.Date:
                    DateTime dateVal;
                    // DateTime.TryParse and decimal.TryParse follow the current culture, so the
                    // same default text can parse differently per machine.
                    if (DateTime.TryParse(this.DefaultValue, out dateVal))
                        _value = dateVal;
                    else
                        throw new InvalidCastException("UserField: " + this.Field + " Type: " + this.Type.ToString() + " defined as not nullable with invalid default value '" + this.DefaultValue + "'");
                    break;
                case UserDefinedFieldTypEnum.Integer:
                    short shortVal;
                    if (Int16.TryParse(this.DefaultValue, out shortVal))
                        _value = shortVal;
                    else
                        throw new InvalidCastException("UserField " + this.Field + " Type: " + this.Type.ToString() + " defined as not nullable with invalid default value '" + this.DefaultValue + "'");
                    break;
                case UserDefinedFieldTypEnum.LongInteger:
                    int intVal;
                    if (int.TryParse(this.DefaultValue, out intVal))
                        _value = intVal;
                    else
                        throw new InvalidCastException("UserField " + this.Field + " Type: " + this.Type.ToString() + " defined as not nullable with invalid default value '" + this.DefaultValue + "'");
                    break;
                case UserDefinedFieldTypEnum.Money:
                    decimal decVal;
                    if (decimal.TryParse(this.DefaultValue, out decVal))
                        _value = decVal;
                    else
                        throw new InvalidCastException("UserField " + this.Field + " Type: " + this.Type.ToString() + " defined as not nullable with invalid default value '" + this.DefaultValue + "'");
                    break;
                case UserDefinedFieldTypEnum.Text:
                    // An empty string is accepted as a text default; only null throws.
                    if (this.DefaultValue != null)
                        _value = this.DefaultValue;
                    else
                        throw new InvalidCastException("UserField " + this.Field + " Type: " + this.Type.ToString() + " defined as not nullable with invalid default value '" + this.DefaultValue + "'");
                    break;
                default:
                    throw new NotSupportedException("Unknown Type " + Type.ToString() + " for user defined field: " + this.Field);
            }
        }

        /// <summary>
        /// Get the value as a string for whatever reason. Big lists maybe
        /// </summary>
        /// <returns></returns>
        public string GetString()
        {
            // Values that are not strings return null, not their text form.
            if (this.Value is string)
                return this.Value.ToString();
            else
                return null;
        }

        /// <summary>
        /// compare this object to another. match value null and type
        /// </summary>
        /// <param name="prop"></param>
        /// <param name="ignoreEmptyStrings"></param>
        /// <param name="ignoreDateTimeTicks"></param>
        /// <returns></returns>
        public bool IsIdentical(UserDefinedField prop, bool ignoreEmptyStrings, bool ignoreDateTimeTicks)
        {
            try
            {
                // check the value for null
                if ((this.Value == null || this.Value is DBNull) && (prop.Value == null || prop.Value is DBNull))
                    // Good
                    return true;
                // If both types are text, and we select ignore nulls and whitespace as identical, then just compare the strings
                if (prop.Type == UserDefinedFieldTypEnum.Text && ignoreEmptyStrings)
                    return string.Equals(this.Value?.ToString() ?? string.Empty, prop.Value?.ToString() ?? string.Empty);
                // If either side is null, they are not identical
                if ((this.Value == null || this.Value is DBNull) && !(prop.Value == null || prop.Value is DBNull))
                    return false;
                // if the other is null, not identical
                if (!(this.Value == null || this.Value is DBNull) && (prop.Value == null || prop.Value is DBNull))
                    return false;
                if (prop.Type == UserDefinedFieldTypEnum.Date && ignoreDateTimeTicks)
                {
                    // Both sides round-trip through text, so sub-second parts drop out: 10:00:00.1
                    // and 10:00:00.9 both render as 10:00:00 and compare equal. When neither side
                    // parses, both stay at DateTime.MinValue and compare equal.
                    bool testDateThis = DateTime.TryParse(Value?.ToString(), out DateTime thisDate);
                    bool testDateProp = DateTime.TryParse(prop.Value?.ToString(), out DateTime propDate);
                    // if its a date, we are ignoring the ticks on the time. if they aren't both date types they aren't the same
                    if (testDateThis != testDateProp)
                        return false;
                    return DateTime.Equals(thisDate, propDate);
                }

                // Values are compared by their text, so a boxed short 5 matches an int 5, while
                // decimal 1.0 and 1.00 differ because decimal text keeps its scale.
                return string.Equals(this.Value?.ToString(), prop.Value?.ToString());
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// compare this object to another, does not ignore empty string or datetimes tics. 
        /// </summary>
        /// <param name="prop">the property to compare to</param>
        /// <returns>true if matching value and type</returns>
        public bool IsIdentical(UserDefinedField prop)
        {
            return IsIdentical(prop, false, false);
        }
    }

}
