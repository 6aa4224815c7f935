/*
 * Copies matching public properties from one object onto another by reflection, converting each
 * value to the destination property's type. Properties are paired by name, ignoring case, after
 * dropping any that are named in a comma-separated ignore list. Nullable destination types get
 * their own branch: a null source clears the target, and empty dates become null. Plain value
 * types keep DateTime.MinValue for such dates instead. Supported primitives go through
 * ConversionHelper, enums are parsed from their string form, and anything else is assigned
 * unchanged.
 */
using System;
using System.Linq;
using System.ComponentModel;
using System.Reflection;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Chargenkosten.Helper
{
    public static class Utils
    {
        /// <summary>
        /// Both source and dest must be non-null. The property set comes from the runtime type of
        /// source rather than T, so a derived instance contributes its extra properties.
        /// </summary>
        public static void CopyValuesFromOther<T>(T source, object dest, string ignoreProperties, ILogger logger)
        {
            var ignore = new string[] { };
            // A null list ignores nothing. Otherwise each name is trimmed and lowercased, so " Id,
            // Name " becomes id and name, which are matched against lowercased source property
            // names.
            if (ignoreProperties != null)
                ignore = ignoreProperties.Split(',').Select(c => c.Trim().ToLower()).ToArray();

            // TypeDescriptor view of the destination, used below only to read the declared type of
            // the matched property.
            var b = TypeDescriptor.GetProperties(dest.GetType());

            // Only properties with both a getter and a setter and a public property type are
            // copied. Read-only and write-only source properties are skipped.
            foreach (var sourceProp in source.GetType().GetProperties().Where(c => c.CanRead && c.CanWrite && c.PropertyType.IsPublic && !ignore.Contains(c.Name.ToLower())))
            {
                if (dest.GetType().GetProperties().Any(p => string.Equals(p.Name, sourceProp.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    // If dest has several properties that differ only in case, the first one
                    // returned by reflection wins.
                    PropertyInfo prop = dest.GetType().GetProperties().FirstOrDefault(p => string.Equals(p.Name, sourceProp.Name, StringComparison.OrdinalIgnoreCase));

                    // Read-only destination properties are skipped without any message.
                    if (prop == null || !prop.CanWrite) continue;

                    // The lookup uses the destination's own property name, so this case-sensitive
                    // search finds the property matched above.
                    var d = b.Find(prop.Name, false);

                    // Returns null for non-nullable types: int? yields int while int yields null,
                    // and that result chooses between the two branches below.
                    Type t = Nullable.GetUnderlyingType(d.PropertyType);

                    if (t != null)
                    {
                        try
                        {
                            // A null source value clears the nullable target without any
                            // conversion.
                            if (sourceProp.GetValue(source) == null)
                            {
                                prop.SetValue(dest, null);

                            }
                            else
                            {
                                if (t == typeof(bool))
                                {
                                    prop.SetValue(dest, ConversionHelper.ToBoolean(sourceProp.GetValue(source)));
                                }
                                else if (t == typeof(byte))
                                {
                                    prop.SetValue(dest, ConversionHelper.ToByte(sourceProp.GetValue(source)));
                                }
                                else if (t == typeof(short))
                                {
                                    prop.SetValue(dest, ConversionHelper.ToInt16(sourceProp.GetValue(source)));
                                }
                                else if (t == typeof(int))
                                {
                                    prop.SetValue(dest, ConversionHelper.ToInt32(sourceProp.GetValue(source)));
                                }
                                else if (t == typeof(decimal))
                                {
                                    prop.SetValue(dest, ConversionHelper.ToDecimal(sourceProp.GetValue(source)));
                                }
                                else if (t == typeof(DateTime))
                                {
                                    // A date whose ToOADate is 0.0, the OLE Automation zero, is
                                    // treated as empty and stored as null.
                                    if (DateTimeHelper.IsDate(sourceProp.GetValue(source)) && ConversionHelper.ToDateTime(sourceProp.GetValue(source)).ToOADate() == 0.0)
                                    {
                                        prop.SetValue(dest, null, null);
                                    }
                                    else if (sourceProp.GetValue(source) is DateTime dt1 && dt1 == DateTime.MinValue)
                                    {
                                        // A source value of DateTime.MinValue is also treated as
                                        // empty and becomes null.
                                        prop.SetValue(dest, null, null);
                                    }
                                    else
                                        prop.SetValue(dest,
                                            ConversionHelper.ToDateTime(sourceProp.GetValue(source)));
                                }
                                else if (t == typeof(string))
                                {
                                    prop.SetValue(dest,
                                        ConversionHelper.ToString(sourceProp.GetValue(source)));
                                }
                                else if (t.IsEnum)
                                {
                                    // Enum.Parse accepts a member name or a numeric string, so the
                                    // source value is first turned into text. An unknown name
                                    // throws and is logged in the catch below.
                                    var enumval2 = Enum.Parse(t.UnderlyingSystemType,
                                        ConversionHelper.ToString(sourceProp.GetValue(source)));
                                    prop.SetValue(dest, enumval2, null);
                                }
                                else
                                {
                                    // Any other nullable type is assigned unconverted, so the
                                    // source value must already fit the target type.
                                    prop.SetValue(dest, sourceProp.GetValue(source) ?? null);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            var message = "CopyValuesFromOther: Property '" + prop.Name + "' vom Typ '" +
                                          prop.PropertyType.Name +
                                          "' nicht in Objekt vom Typ '" + dest.GetType().Name + "' übertragen. " +
                                          Environment.NewLine +
                                          ex.Message;
                            logger.Error(message);
                            // A bare throw keeps the original stack trace after the message is
                            // logged.
                            throw;
                        }
                    }
                    else
                    {
                        // For non-nullable targets, errors raised in these typed conversion
                        // branches are not caught here and propagate without being logged.
                        if (prop.PropertyType == typeof(bool))
                        {
                            prop.SetValue(dest, ConversionHelper.ToBoolean(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType == typeof(byte))
                        {
                            prop.SetValue(dest, ConversionHelper.ToByte(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType == typeof(short))
                        {
                            prop.SetValue(dest, ConversionHelper.ToInt16(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType == typeof(int))
                        {
                            prop.SetValue(dest, ConversionHelper.ToInt32(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType == typeof(decimal))
                        {
                            prop.SetValue(dest, ConversionHelper.ToDecimal(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType == typeof(DateTime))
                        {
                            // A non-nullable DateTime cannot hold null, so the OLE Automation zero
                            // date maps to DateTime.MinValue instead.
                            if (DateTimeHelper.IsDate(sourceProp.GetValue(source)) && ConversionHelper.ToDateTime(sourceProp.GetValue(source)).ToOADate() == 0.0)
                                prop.SetValue(dest, DateTime.MinValue);
                            else
                                prop.SetValue(dest,
                                    ConversionHelper.ToDateTime(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType == typeof(string))
                        {
                            prop.SetValue(dest, ConversionHelper.ToString(sourceProp.GetValue(source)));
                        }
                        else if (prop.PropertyType.IsEnum)
                        {
                            // Parses the text form of the source value directly into the target
                            // enum type.
                            var enumval2 = Enum.Parse(prop.PropertyType,
                                ConversionHelper.ToString(sourceProp.GetValue(source)));
                            prop.SetValue(dest, enumval2, null);
                        }
                        else
                        {
                            try
                            {
                                // Fallback for reference and other types: the value is assigned
                                // unchanged, so a mismatched type fails inside SetValue and is
                                // logged before rethrowing.
                                prop.SetValue(dest, sourceProp.GetValue(source));
                            }
                            catch (Exception ex)
                            {
                                var message = "CopyValuesFromOther: Property '" + prop.Name + "' vom Typ '" +
                                              prop.PropertyType.Name +
                                              "' nicht in Objekt vom Typ '" + dest.GetType().Name +
                                              "' übertragen. " + Environment.NewLine +
                                              ex.Message;
                                logger.Error(message);
                                throw;
                            }
                        }
                    }
                }

            }
        }
    }
}
