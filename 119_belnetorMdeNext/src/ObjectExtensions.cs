/*
 * Two overloads report whether a value's runtime type, or a given Type, is one of eleven built-in
 * integer or floating-point types. Char, bool and all other types return false.
 */
using System;

namespace belnetor.Mde.Next
{
    public static class ObjectExtensions
    {
        /// <summary>
        /// Calls GetType, so the value must not be null. A boxed nullable int arrives as int and
        /// counts as numeric.
        /// </summary>
        public static bool IsNumericType(this object o)
        {
            switch (Type.GetTypeCode(o.GetType()))
            {
                case TypeCode.Byte:
                case TypeCode.SByte:
                case TypeCode.UInt16:
                case TypeCode.UInt32:
                case TypeCode.UInt64:
                case TypeCode.Int16:
                case TypeCode.Int32:
                case TypeCode.Int64:
                case TypeCode.Decimal:
                case TypeCode.Double:
                case TypeCode.Single:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Type.GetTypeCode maps an enum to its underlying type, so enum types return true.
        /// typeof(int?) gives TypeCode.Object and returns false.
        /// </summary>
        public static bool IsNumericType(this Type o)
        {
            switch (Type.GetTypeCode(o))
            {
                case TypeCode.Byte:
                case TypeCode.SByte:
                case TypeCode.UInt16:
                case TypeCode.UInt32:
                case TypeCode.UInt64:
                case TypeCode.Int16:
                case TypeCode.Int32:
                case TypeCode.Int64:
                case TypeCode.Decimal:
                case TypeCode.Double:
                case TypeCode.Single:
                    return true;
                default:
                    return false;
            }
        }
    }
}
