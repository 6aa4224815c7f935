/*
 * Holds one user-defined field: its definition (name, type, size, flags, default text, combo box
 * settings) and its current value. The value is filled in lazily: reading it while null on a
 * non-nullable field parses DefaultValue according to Type, which can throw. GetValue converts the
 * stored object to a requested struct type, and IsIdentical compares values as text.
 */
using System;

namespace belnetor.Extensions.Data
{
    public class UserDefinedField
    {
        private object _value = null;
        /// <summary>
        /// Defaults to true, so a fresh field returns null from Value until it is set; setting it
        /// to false turns on the default-value fallback.
        /// </summary>
        public bool Nullable { get; set; } = true;
        public string Field { get; set; }
        public UserDefinedFieldTypEnum Type { get; set; }
        public string Description { get; set; }
        public int? Size { get; set; }

        public bool Locked { get; set; }
        public bool Readonly { get; set; }

        /// <summary>
        /// The getter may write _value and may throw InvalidCastException or NotSupportedException
        /// from SetDefaultValue. Null can still be stored through the setter and is replaced on the
        /// next read.
        /// </summary>
        public object Value
        {
            get
            {
                if (_value == null && !Nullable)
                    SetDefaultValue();
                return _value;
            }
            set { _value = value; }
        }
        public string DefaultValue { get; set; }
        public short ComboBoxMode { get; set; }
        public string ComboBoxSource { get; set; }

        public UserDefinedField Clone()
        {
            // Shallow copy: the value reference and every other member are copied as they are.
            return (UserDefinedField)this.MemberwiseClone();
        }

        /// <summary>
        /// Checks run in this order: DBNull and null give null, and a value already of type T is
        /// returned. For a non-enum target, a long target or long source goes through
        /// Convert.ChangeType, as does any double source, so long 3 as short gives 3 and double 2.7
        /// as int gives 3. A bool target is true only when the value converts to the integer -1, so
        /// 1 gives false, and enum targets use Enum.ToObject. Anything else, such as a string asked
        /// for as int, gives null.
        /// </summary>
        public T? GetValue<T>() where T : struct
        {
            // normale Umwandlung Long -> Short
            if (Value is System.DBNull)
                return null;
            if (Value == null)
                return null;
            if (Value is T value)
                return value;

            try
            {
                // versuch auf die Schnelle umzuwandeln
                if (!typeof(T).IsEnum && (typeof(T) == typeof(long) || Value is long))
                {
                    return (T)Convert.ChangeType(Value, typeof(T));
                }
                if (Value is double)
                {
                    return (T)Convert.ChangeType(Value, typeof(T));
                }

                if (typeof(T) == typeof(bool))
                {
                    bool? b = ((int)Convert.ChangeType(Value, typeof(int))) == -1;
                    if (Value == null)
                        b = null;
                    return (T)Convert.ChangeType(b, typeof(T));

                }
                if (typeof(T).IsEnum)
                    return (T)Enum.ToObject(typeof(T), Value);
            }
            catch (Exception)
            {
                // Any conversion failure becomes an InvalidCastException naming the field and the
                // requested type.
                throw new InvalidCastException($"UserDefinedField {Field} requested type {typeof(T)}");
            }
            return null;
        }

        /// <summary>
        /// Parses DefaultValue into the CLR type the field type implies. Boolean comes from integer
        /// text, with nonzero meaning true; Date uses DateTime.TryParse with the current culture;
        /// Integer becomes short, LongInteger int, and Money decimal; Text accepts any non-null
        /// string, including empty. Unparsable text throws InvalidCastException and an unlisted
        /// type throws NotSupportedException, leaving _value null.
        /// </summary>
        private void SetDefaultValue()
        {
            switch (Type)
            {
                case UserDefinedFieldTypEnum.Boolean:
                    {
                        if (int.TryParse(DefaultValue, out int value))
                            _value = (value != 0);
                        else throw new InvalidCastException(
                            $"UserField: {Field} Type: {Type}  defined as not nullable with invalid default value '{DefaultValue}'");
                        break;
                    }

                case UserDefinedFieldTypEnum.Date:
                    {
                        if (DateTime.TryParse(DefaultValue, out DateTime value))
                            _value = value;
                        else throw new InvalidCastException(
                            $"UserField: {Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                        break;
                    }

                case UserDefinedFieldTypEnum.Integer:
                    {
                        if (short.TryParse(DefaultValue, out var value))
                            _value = value;
                        else throw new InvalidCastException(
                            $"UserField {Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                        break;
                    }
                case UserDefinedFieldTypEnum.LongInteger:
                    {
                        if (int.TryParse(DefaultValue, out int value))
                            _value = value;
                        else throw new InvalidCastException(
                            $"UserField {Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                        break;
                    }
                case UserDefinedFieldTypEnum.Money:
                    {
                        if (decimal.TryParse(DefaultValue, out var value))
                            _value = value;
                        else throw new InvalidCastException(
                            $"UserField {Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                        break;
                    }
                case UserDefinedFieldTypEnum.Text:
                    {
                        if (DefaultValue != null)
                            _value = DefaultValue;
                        else throw new InvalidCastException(
                            $"UserField {Field} Type: {Type} defined as not nullable with invalid default value '{DefaultValue}'");
                        break;
                    }
                default:
                    throw new NotSupportedException($"Unknown Type {Type} for user defined field: {Field}");
            }
        }

        public string GetString()
        {
            // Only string values are returned; numbers, dates and null all give null.
            if (Value is string)
                return Value.ToString();
            else return null;
        }

        /// <summary>
        /// Compares the two values as text, so int 1 and string "1" count as identical and so do
        /// two nulls, while null against any value does not. Reading Value on either side may first
        /// fill in a default.
        /// </summary>
        public bool IsIdentical(UserDefinedField prop)
        {
            if (Value != null && prop.Value == null)
                return false;
            if (Value == null && prop.Value != null)
                return false;
            if (Value == null && prop.Value == null)
                return true;
            if (Value.ToString() != prop.Value.ToString())
                return false;

            return true;
        }
    }
}
