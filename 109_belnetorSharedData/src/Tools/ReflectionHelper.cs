using System;
using System.Collections;
using System.Linq;
using System.Reflection;

namespace belnetor.Shared.Tools
{
    /// <summary>
    /// Reflection helpers: copying and comparing properties, reading non-public members and creating
    /// an object from "Namespace.Type, Assembly".
    /// </summary>
    public static class ReflectionHelper
    {
        private const BindingFlags AnyInstance = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy;

        /// <summary>Copies every readable property of source to the writable property of the same name and type of dest.</summary>
        public static void CopyProperties(object source, object dest)
        {
            if (source == null || dest == null) return;
            foreach (var sp in source.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public).Where(p => p.CanRead && p.GetIndexParameters().Length == 0))
            {
                // a property hidden by one of the same name (new) in a derived type stands twice: the type's own one is taken
                var dp = dest.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public).Where(p => p.Name == sp.Name).OrderBy(p => p.DeclaringType == dest.GetType() ? 0 : 1).FirstOrDefault();
                if (dp == null || !dp.CanWrite || dp.GetIndexParameters().Length > 0 || !dp.PropertyType.IsAssignableFrom(sp.PropertyType)) continue;
                dp.SetValue(dest, sp.GetValue(source));
            }
        }

        public static object GetPropertyValue(object obj, string propertyName)
        {
            for (var t = obj?.GetType(); t != null; t = t.BaseType)
            {
                var p = t.GetProperty(propertyName, AnyInstance);
                if (p != null) return p.GetValue(obj);
            }
            return null;
        }

        public static void SetFieldValue(object obj, string fieldName, object value)
        {
            for (var t = obj?.GetType(); t != null; t = t.BaseType)
            {
                var f = t.GetField(fieldName, AnyInstance);
                if (f != null) { f.SetValue(obj, value); return; }
            }
            throw new MissingFieldException(obj?.GetType().FullName, fieldName);
        }

        /// <summary>The type named "Assembly, Namespace.Type" as callers pass it, or "Namespace.Type, Assembly" (or a type of a loaded assembly).</summary>
        public static Type ResolveType(string typeName)
        {
            var type = Type.GetType(typeName, false);
            if (type != null) return type;
            // the factories (076, 163) name the assembly first: "assembly,type"
            var names = typeName.Split(',').Select(n => n.Trim()).ToArray();
            if (names.Length == 2 && (type = Type.GetType(names[1] + ", " + names[0], false)) != null) return type;
            return AppDomain.CurrentDomain.GetAssemblies().SelectMany(a => names.Select(n => a.GetType(n, false))).FirstOrDefault(t => t != null);
        }

        /// <summary>A new instance of the named type, null when the type is not found.</summary>
        public static object Create(string typeName)
        {
            var type = ResolveType(typeName);
            return type == null ? null : Activator.CreateInstance(type);
        }

        /// <summary>True when both objects have equal public property values, compared recursively.</summary>
        public static bool DeepCompare(object obj1, object obj2)
        {
            if (ReferenceEquals(obj1, obj2)) return true;
            if (obj1 == null || obj2 == null || obj1.GetType() != obj2.GetType()) return false;
            var type = obj1.GetType();
            if (type.IsPrimitive || type.IsEnum || obj1 is string || obj1 is decimal || obj1 is DateTime || obj1 is Guid)
                return obj1.Equals(obj2);
            if (obj1 is IEnumerable e1)
            {
                var l1 = e1.Cast<object>().ToList();
                var l2 = ((IEnumerable)obj2).Cast<object>().ToList();
                return l1.Count == l2.Count && l1.Zip(l2, DeepCompare).All(b => b);
            }
            return type.GetProperties(BindingFlags.Instance | BindingFlags.Public)
                       .Where(p => p.CanRead && p.GetIndexParameters().Length == 0)
                       .All(p => DeepCompare(p.GetValue(obj1), p.GetValue(obj2)));
        }
    }
}
