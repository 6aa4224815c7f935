/*
 * Holds single named values of a ParameterBag between packing and write-back. Each wrapper carries
 * a name, a value, the type code it was read with and an Exists flag. The typed subclasses fix the
 * type code in their parameterless constructor and set Exists only in the constructor that takes a
 * value. CreateGarritixPropertyWrapper reads a value from the bag's typed collection for the type
 * the bag reports. SetGarritixProperty writes a wrapper back into the collection chosen by the
 * wrapper's type code, substituting a default for null.
 */
using System;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Logging;
using System.Linq;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
 
    /// <summary>
    /// The TypeCode decides which typed collection of the bag the value is written back to.
    /// </summary>
    public class GarritixPropertyWrapper
    {
        public string Name { get; set; }
        /// <summary>
        /// The name-only constructors leave this false, and write-back treats such a wrapper like a
        /// name that was never packed.
        /// </summary>
        public bool Exists { get; set; }
        public object Value { get; set; }
        public bool HasValue()
        {
            // A nullable value type boxed without a value becomes a null reference, so a wrapper
            // built from a null decimal?, short? or int? reports no value.
            return Value != null;
        }

        public TypeCode TypeCode { get; set; }
    }

    public class GarritixPropertyDecimalWrapper : GarritixPropertyWrapper
    {
        public GarritixPropertyDecimalWrapper()
        {
            TypeCode = TypeCode.Decimal;
        }

        public GarritixPropertyDecimalWrapper(string name)
            : this()
        {
            this.Name = name;
        }

        /// <summary>
        /// As in each typed wrapper below, this is the only constructor that sets Exists, so only
        /// wrappers built with a value are written back.
        /// </summary>
        public GarritixPropertyDecimalWrapper(string name, decimal? value)
            : this(name)
        {
            this.Value = value;
            this.Exists = true;
        }

        /// <summary>
        /// Unboxes Value. If Value was replaced through its setter with another boxed type, such as
        /// an int, the cast throws InvalidCastException instead of converting.
        /// </summary>
        public decimal? GetValue()
        {
            return (decimal?)this.Value;
        }
    }

    public class GarritixPropertyShortWrapper : GarritixPropertyWrapper
    {
        public GarritixPropertyShortWrapper()
        {
            TypeCode = TypeCode.Int16;
        }

        public GarritixPropertyShortWrapper(string name)
            : this()
        {
            this.Name = name;
        }

        public GarritixPropertyShortWrapper(string name, short? value)
            : this(name)
        {
            this.Value = value;
            this.Exists = true;
        }

        public short? GetValue()
        {
            // Same rule as the decimal wrapper: a boxed int 5 here throws InvalidCastException.
            return (short?)this.Value;
        }
    }

    public class GarritixPropertyIntegerWrapper : GarritixPropertyWrapper
    {
        public GarritixPropertyIntegerWrapper()
        {
            TypeCode = TypeCode.Int32;
        }

        public GarritixPropertyIntegerWrapper(string name)
            : this()
        {
            this.Name = name;
        }

        public GarritixPropertyIntegerWrapper(string name, int? value)
            : this(name)
        {
            this.Value = value;
            this.Exists = true;
        }

        public int? GetValue()
        {
            return (int?)this.Value;
        }
    }

    public class GarritixPropertyStringWrapper : GarritixPropertyWrapper
    {
        public GarritixPropertyStringWrapper()
        {
            TypeCode = TypeCode.String;
        }

        public GarritixPropertyStringWrapper(string name)
            : this()
        {
            this.Name = name;
        }

        public GarritixPropertyStringWrapper(string name, string value)
            : this(name)
        {
            this.Value = value;
            this.Exists = true;
        }

        public string GetValue()
        {
            // A Value that is not a string throws InvalidCastException.
            return (string)this.Value;
        }
    }

    public class GarritixPropertyObjectWrapper : GarritixPropertyWrapper
    {
        public GarritixPropertyObjectWrapper()
        {
            TypeCode = TypeCode.Object;
        }

        public GarritixPropertyObjectWrapper(string name)
            : this()
        {
            this.Name = name;
        }

        public GarritixPropertyObjectWrapper(string name, object value)
            : this(name)
        {
            this.Value = value;
            this.Exists = true;
        }

        public object GetValue()
        {
            // Returns the stored reference as it is, with no cast or copy.
            return this.Value;
        }
    }

    /// <summary>
    /// Lookups by name in this list use the first wrapper with that name.
    /// </summary>
    public class GarritixPropertyWrapperList : System.Collections.Generic.List<GarritixPropertyWrapper>
    {
        /// <summary>
        /// Callers check ExistParameter first. The value is read from the collection that matches
        /// the type the bag reports, so the wrapper's TypeCode equals that type, and object values
        /// are kept by reference. Any other type code throws NotSupportedException, which is logged
        /// and rethrown.
        /// </summary>
        public static GarritixPropertyWrapper CreateGarritixPropertyWrapper(string name, ParameterBag garritixProperties)
        {
            try
            {
                TypeCode propType = garritixProperties.GetParameterType(name);

                GarritixPropertyWrapper wrapper;

                switch (propType)
                {
                    case TypeCode.Decimal:
                        wrapper = new GarritixPropertyDecimalWrapper(name, garritixProperties.DecimalValues[name]);
                        break;
                    case TypeCode.Int16:
                        wrapper = new GarritixPropertyShortWrapper(name, garritixProperties.ShortValues[name]);
                        break;
                    case TypeCode.Int32:
                        wrapper = new GarritixPropertyIntegerWrapper(name, garritixProperties.IntegerValues[name]);
                        break;
                    case TypeCode.String:
                        wrapper = new GarritixPropertyStringWrapper(name, garritixProperties.StringValues[name]);
                        break;
                    case TypeCode.Object:
                        wrapper = new GarritixPropertyObjectWrapper(name, garritixProperties.ObjectValues[name]);
                        break;
                    default:
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", propType));
                }
                return wrapper;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
           
        }

        /// <summary>
        /// Writes one packed value back into the bag. A name with no wrapper, or whose wrapper does
        /// not exist, is left alone unless removeMissingProps is true, in which case its bag entry
        /// is removed. Otherwise the value goes into the collection chosen by the wrapper's
        /// TypeCode, and a null value becomes 0m, 0, 0, string.Empty or null according to that
        /// type.
        /// </summary>
        public static void SetGarritixProperty(GarritixPropertyWrapperList wrapperList, string name, ParameterBag garritixProperties, bool removeMissingProps)
        {
            try
            {
                var garritixProperty = wrapperList.FirstOrDefault(p => p.Name == name);

                if (garritixProperty == null || !garritixProperty.Exists)
                {
                    if (removeMissingProps)
                    {
                        if (garritixProperties.ExistParameter(name))
                            garritixProperties.RemoveParameter(name);
                    }

                    return;
                }

                switch (garritixProperty.TypeCode)
                {
                    case TypeCode.Decimal:
                        var decimalValue = default(decimal);
                        if (garritixProperty.HasValue())
                        {
                            // Wrappers from CreateGarritixPropertyWrapper take the typed path. The
                            // Convert path covers a plain GarritixPropertyWrapper whose TypeCode
                            // was set by hand; for example, a boxed int 2 with TypeCode Decimal is
                            // written as 2m.
                            if (garritixProperty is GarritixPropertyDecimalWrapper)
                                decimalValue = ((GarritixPropertyDecimalWrapper)garritixProperty).GetValue().GetValueOrDefault();
                            else
                                decimalValue = Convert.ToDecimal(garritixProperty.Value);
                        }
                        garritixProperties.DecimalValues[name] = decimalValue;
                        break;
                    case TypeCode.Int16:
                        var shortValue = (short)0;
                        if (garritixProperty.HasValue())
                        {
                            // Convert.ToInt16 throws OverflowException for values outside -32768
                            // to 32767, for example an int 40000; the catch logs it and rethrows.
                            if (garritixProperty is GarritixPropertyShortWrapper)
                                shortValue = ((GarritixPropertyShortWrapper)garritixProperty).GetValue().GetValueOrDefault();
                            else
                                shortValue = Convert.ToInt16(garritixProperty.Value);
                        }
                        garritixProperties.ShortValues[name] = shortValue;
                        break;
                    case TypeCode.Int32:
                        var intValue = 0;
                        if (garritixProperty.HasValue())
                        {
                            if (garritixProperty is GarritixPropertyIntegerWrapper)
                                intValue = ((GarritixPropertyIntegerWrapper)garritixProperty).GetValue().GetValueOrDefault();
                            else
                                intValue = Convert.ToInt32(garritixProperty.Value);
                        }
                        garritixProperties.IntegerValues[name] = intValue;
                        break;
                    case TypeCode.String:
                        var stringValue = string.Empty;
                        if (garritixProperty.HasValue())
                        {
                            if (garritixProperty is GarritixPropertyStringWrapper)
                                stringValue = ((GarritixPropertyStringWrapper)garritixProperty).GetValue();
                            else
                                stringValue = Convert.ToString(garritixProperty.Value);
                        }
                        // A string packed as null fails HasValue, so it comes back as string.Empty
                        // rather than null.
                        garritixProperties.StringValues[name] = stringValue;
                        break;
                    case TypeCode.Object:
                        var objectValue = default(object);
                        if (garritixProperty.HasValue())
                        {
                            // Both branches yield the same reference, and object values are never
                            // converted.
                            if (garritixProperty is GarritixPropertyObjectWrapper)
                                objectValue = ((GarritixPropertyObjectWrapper)garritixProperty).GetValue();
                            else
                                objectValue = garritixProperty.Value;
                        }
                        garritixProperties.ObjectValues[name] = objectValue;
                        break;
                    default:
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", garritixProperty.TypeCode));
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }

}
