/*
 * Copies every parameter of one ParameterBag into another while keeping its type. A key that
 * already exists in the destination is removed first, so the source value replaces it.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Integration.Extensions
{
    public static class ParameterBagExt
    {
        public static void CopyTo(this ParameterBag source, ParameterBag dest)
        {
            if (source == null) throw new ArgumentNullException("source");
            if (dest == null) throw new ArgumentNullException("dest");
            // An empty source leaves dest untouched.
            if (source.Empty()) return;

            source.Keys.ToList().ForEach(key =>
            {
                // Removing the key first means the value is written fresh under the source's type,
                // not merged with what dest held.
                if (dest.ExistParameter(key)) dest.RemoveParameter(key);

                var type = source.GetParameterType(key);
                // Only Object, Int16, Int32, Decimal and String are copied. Any other type throws
                // NotSupportedException, and keys copied before it stay in dest.
                switch (type)
                {
                    case TypeCode.Object:
                        dest.ObjectValues[key] = source.ObjectValues[key];
                        break;
                    case TypeCode.Int16:
                        dest.ShortValues[key] = source.ShortValues[key];
                        break;
                    case TypeCode.Int32:
                        dest.IntegerValues[key] = source.IntegerValues[key];
                        break;
                    case TypeCode.Decimal:
                        dest.DecimalValues[key] = source.DecimalValues[key];
                        break;
                    case TypeCode.String:
                        dest.StringValues[key] = source.StringValues[key];
                        break;
                    default:
                        throw new NotSupportedException(string.Format("Der Parametertyp '{0}' wird derzeit nicht unterstützt.", type));
                }
            });
        }
    }
}
