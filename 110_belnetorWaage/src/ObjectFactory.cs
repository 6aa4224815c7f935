/*
 * Creates a driver from "Assembly, Namespace.Type" by loading the named assembly and passing the
 * given arguments to the constructor Activator picks.
 */
using System;
using System.Reflection;

namespace belnetor.Waage.Core;

/// <summary>
/// Creates a driver from its abaWaage.ProviderName, a string of the form
/// "AssemblyName, Namespace.ClassName" (assembly first).
/// </summary>
internal static class ObjectFactory
{
    public static object Create(string typeName, params object[] parameters)
    {
        Type resolvedType = ResolveType(typeName);
        return Activator.CreateInstance(resolvedType, parameters);
    }

    public static Type ResolveType(string typeString)
    {
        // Splits at the first comma: "MyDrivers, MyDrivers.Scale" loads MyDrivers and looks up
        // MyDrivers.Scale case-sensitively, throwing when the type is missing.
        int commaPosition = typeString.IndexOf(",");
        if (commaPosition < 0)
            throw new ArgumentException("Can't load type " + typeString);
        string assemblyName = typeString.Substring(0, commaPosition).Trim();
        string typeName = typeString.Substring(commaPosition + 1).Trim();
        Assembly assembly = Assembly.Load(new AssemblyName(assemblyName));
        return assembly.GetType(typeName, true, false);
    }
}
