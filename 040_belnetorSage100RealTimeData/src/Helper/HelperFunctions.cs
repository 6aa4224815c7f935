/*
 * Reflection helpers for reading object properties, plus message formatting. GetPropValue builds
 * one getter per PropertyInfo through CreateGetter, BuildConvertExpression and
 * BuildNonNullConvert, and keeps it in _cache, so later reads of the same property run a compiled
 * delegate without reflection. Each getter casts the object to the declaring type, reads the
 * property and converts the value into a fixed set of output types. The remaining methods build
 * message summaries and comma lists and read context tags from a DataContainer.
 */
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Text;

namespace belnetor.Sage100.RealTimeData.Helper
{
    public static class HelperFunctions
    {
        /// <summary>
        /// Uses the runtime type of bObject rather than T, so a derived instance yields the derived
        /// type's public properties. A null argument throws NullReferenceException.
        /// </summary>
        public static PropertyInfo[] GetProperties<T>(T bObject) where T: class
        {
            Type type = bObject.GetType();
            return type.GetProperties();
        }

        /// <summary>
        /// Prüft, ob die Property einen einfachen Typ hat (string oder Werttyp ohne Indexparameter).
        /// </summary>
        public static bool IsPropertySimpleType(PropertyInfo prop)
        {
            // Because && binds tighter than ||, string always qualifies. Any other type qualifies
            // only if its base type is not object, it is neither a class nor an interface, and the
            // property has no index parameters. Value types pass the base-type test because their
            // base is ValueType or Enum.
            return prop.PropertyType == typeof(string) ||
                   prop.PropertyType.BaseType != typeof(object) &&
                   !prop.PropertyType.IsClass &&
                   !prop.PropertyType.IsInterface &&
                   prop.GetIndexParameters().Length == 0;
        }

        public static object GetPropValue(PropertyInfo prop, object fromObject)
        {
            // A null property yields null without touching the cache.
            if (prop == null) return null;

            // cache lookup (creates getter the first time)
            if (!_cache.TryGetValue(prop, out var getter))
            {
                getter = CreateGetter(prop);
                _cache[prop] = getter;
            }

            // fromObject must be an instance of the property's declaring type, or the compiled
            // cast throws InvalidCastException. A null object fails when the property is read.
            return getter(fromObject);
        }

        private static Func<object, object> CreateGetter(PropertyInfo prop)
        {
            // param: (object)
            var objParam = Expression.Parameter(typeof(object), "obj");

            // (DeclaringType)obj
            var castObj = Expression.Convert(objParam, prop.DeclaringType);

            // prop or indexer
            Expression propAccess;
            // For an indexer, Type.Missing is passed as the only index argument, so building the
            // expression needs an indexer that takes one argument accepting it.
            if (prop.GetIndexParameters().Length != 0)
            {
                // indexer access: ((DeclaringType)obj).Item[Type.Missing]
                propAccess = Expression.Property(castObj, prop, Expression.Constant(Type.Missing));
            }
            else
            {
                propAccess = Expression.Property(castObj, prop);
            }

            // convert depending on the property type (Int16/Int32/string/Guid/DateTime/Convert.To*)
            Expression valueExpr = BuildConvertExpression(propAccess, prop.PropertyType);

            // (object)(valueExpr)
            var boxed = Expression.Convert(valueExpr, typeof(object));

            // Func<object,object> => obj => boxed
            var lambda = Expression.Lambda<Func<object, object>>(boxed, objParam);

            // Compilation happens here only once per property, because GetPropValue caches the
            // delegate.
            return lambda.Compile();
        }

        /// <summary>
        /// Baut den Umwandlungsausdruck für den Wert abhängig vom Property-Typ auf.
        /// </summary>
        private static Expression BuildConvertExpression(Expression valueExpr, Type propType)
        {
            var underlying = Nullable.GetUnderlyingType(propType);
            var effectiveType = underlying ?? propType;

            // Non-nullable value types go straight to conversion. Reference types and Nullable<T>
            // take the null-checked block below, so a null value comes out as null instead of
            // throwing. For example, an int? holding 5 is unwrapped to int and converted by
            // Convert.ToInt32 to a boxed 5, and an int? holding null gives null.
            if (effectiveType.IsValueType && underlying == null)
            {
                return BuildNonNullConvert(valueExpr, effectiveType);
            }
            else
            {
                // null & nullable
                var asObject = Expression.Convert(valueExpr, typeof(object));
                // The value is boxed into a block variable once, so the property is read a single
                // time for both the null test and the conversion.
                var tmp = Expression.Variable(typeof(object), "v");

                var body = Expression.Block(
                    new[] { tmp },
                    Expression.Assign(tmp, asObject),
                    Expression.Condition(
                        Expression.Equal(tmp, Expression.Constant(null, typeof(object))),
                        Expression.Constant(null, typeof(object)),
                        Expression.Convert(BuildNonNullConvert(Expression.Convert(tmp, effectiveType), effectiveType), typeof(object))
                    )
                );
                return body;
            }
        }

        /// <summary>
        /// Chooses the output per type. Byte, short, int, decimal, double and DateTime go through
        /// the matching Convert method, string goes through Convert.ToString, and Guid is parsed
        /// from its string form. Enums are rebuilt from Convert.ToInt32, and types no branch
        /// handles yield a null constant. The Convert methods are looked up while a getter is
        /// built, not each time it runs.
        /// </summary>
        private static Expression BuildNonNullConvert(Expression v, Type type)
        {
            var to16 = typeof(Convert).GetMethod("ToInt16", new[] { typeof(object) });
            var to32 = typeof(Convert).GetMethod("ToInt32", new[] { typeof(object) });
            var to64 = typeof(Convert).GetMethod("ToInt64", new[] { typeof(object) });
            var toByte = typeof(Convert).GetMethod("ToByte", new[] { typeof(object) });
            var toStr = typeof(Convert).GetMethod("ToString", new[] { typeof(object) });
            var toDec = typeof(Convert).GetMethod("ToDecimal", new[] { typeof(object) });
            var toDbl = typeof(Convert).GetMethod("ToDouble", new[] { typeof(object) });
            var toDt = typeof(Convert).GetMethod("ToDateTime", new[] { typeof(object) });

            if (type == typeof(bool))
            {
                // true gives (short)-1 and false gives (short)0, so bool properties come out as
                // short rather than bool.
                var toBool = Expression.Convert(v, typeof(bool));
                var neum1 = Expression.Constant((short)-1);
                var zero16 = Expression.Constant((short)0);
                return Expression.Condition(toBool, neum1, zero16);
            }
            if (type == typeof(byte)) { return Expression.Call(toByte, Expression.Convert(v, typeof(object))); }
            if (type == typeof(short)) { return Expression.Call(to16, Expression.Convert(v, typeof(object))); }
            if (type == typeof(int)) { return Expression.Call(to32, Expression.Convert(v, typeof(object))); }
            if (type == typeof(long)) { return Expression.Call(toStr, Expression.Convert(v, typeof(object))); }
            if (type == typeof(decimal)) { return Expression.Call(toDec, Expression.Convert(v, typeof(object))); }
            if (type == typeof(double)) { return Expression.Call(toDbl, Expression.Convert(v, typeof(object))); }
            if (type == typeof(string)) { return Expression.Call(toStr, Expression.Convert(v, typeof(object))); }

            if (type == typeof(Guid))
            {
                var toObj = Expression.Call(toStr, Expression.Convert(v, typeof(object)));
                var parse = typeof(Guid).GetMethod("Parse", new[] { typeof(string) });
                return Expression.Call(parse, toObj);
            }
            if (type == typeof(DateTime))
            {
                return Expression.Call(toDt, Expression.Convert(v, typeof(object)));
            }
            if (type.IsEnum)
            {
                var toInt = Expression.Call(to32, Expression.Convert(v, typeof(object)));
                var toEnum = typeof(Enum).GetMethod("ToObject", new[] { typeof(Type), typeof(int) });
                // The value goes through int and back through Enum.ToObject, so the boxed result
                // still has the enum type.
                return Expression.Call(toEnum, Expression.Constant(type), toInt);
            }

            // default/else
            return Expression.Constant(null, typeof(object));
        }

        /// <summary>
        /// Holds one compiled getter per PropertyInfo for the life of the process; entries are
        /// never removed.
        /// </summary>
        private static readonly ConcurrentDictionary<PropertyInfo, Func<object, object>> _cache = new ConcurrentDictionary<PropertyInfo, Func<object, object>>();

        /// <summary>
        /// A single message is returned unchanged. Otherwise up to eight messages are listed as
        /// "-&gt; message" lines, and "und weitere" follows when there are more. For example, 10
        /// messages give 8 lines plus "und weitere", and an empty list gives an empty string.
        /// </summary>
        public static string GetInfoMessageSummary(IList<string> infoMessageList)
        {
            var fehler = new StringBuilder();

            if (infoMessageList.Count == 1) return infoMessageList[0];
            for (var i = 0; i < Math.Min(8, infoMessageList.Count); i++)
            {
                if (i > 0) fehler.Append(Environment.NewLine);
                fehler.AppendFormat("-> {0}", infoMessageList[i]);
            }

            if (infoMessageList.Count > 8)
            {
                fehler.Append(Environment.NewLine);
                fehler.Append("und weitere");
            }

            return fehler.ToString();
        }

        /// <summary>
        /// Extension method: a null or empty list gives an empty string. Otherwise the distinct
        /// values are joined by commas in first-seen order, so ["A", "B", "A"] gives "A,B".
        /// </summary>
        public static string CreateSeparetedString(this IList<string> intFieldlist)
        {
            if (intFieldlist == null) return string.Empty;
            if (intFieldlist.Count == 0) return string.Empty;
            return string.Join(",", intFieldlist.Distinct());
        }

        /// <summary>
        /// Liefert den Wert eines unterstützten Data-Service-Context-Tags aus dem Container
        /// </summary>
        public static object GetDataServiceContextTagValue(DataContainer dc, string dataServiceContextTag)
        {
            // Only these five names are accepted, and any other tag throws NotSupportedException
            // before the container is read. A supported tag that the container lacks yields null.
            string[] supportedDscTags = new string[] { "IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved", "$uuid" };
            if (!supportedDscTags.Contains(dataServiceContextTag))
                throw new NotSupportedException("Tag '" + dataServiceContextTag + "' nicht unterstützt.");

            if (!dc.ContainsField(dataServiceContextTag)) return null;
            return dc[dataServiceContextTag];
        }

        public static bool? GetDataServiceContextTagValue2(DataContainer dc, string dataServiceContextTag)
        {
            // Accepts the same tags except "$uuid" and converts the raw value with
            // Conversion.ToBoolean. A missing field yields null, so callers can tell an absent tag
            // from false.
            string[] supportedDscTags = new string[] { "IsDeleted", "IsDirty", "IsSelected", "IsTemporarySaved" };
            if (!supportedDscTags.Contains(dataServiceContextTag))
                throw new NotSupportedException("Tag '" + dataServiceContextTag + "' nicht unterstützt.");

            if (!dc.ContainsField(dataServiceContextTag)) return null;
            return Conversion.ToBoolean(dc[dataServiceContextTag]);
        }
    }
}
