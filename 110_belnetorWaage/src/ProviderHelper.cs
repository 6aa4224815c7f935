using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace belnetor.Waage.Core;

/// <summary>
/// One selectable scale driver: Assembly is the value stored in abaWaage.ProviderName.
/// </summary>
public class ProviderItem
{
    public string Assembly { get; set; }
    public string DisplayName { get; set; }
    public CommunicationType CommunicationType { get; set; }
}

/// <summary>
/// Lists the browsable drivers ([CommProviderArtibute]) in the belnetor.Waage.*.dll files beside
/// this library.
/// </summary>
public static class ProviderHelper
{
    public static List<ProviderItem> Get()
    {
        var result = new List<ProviderItem>();
        // CodeBase is where the library was loaded from, also when the host shadow-copies it.
        string folder = Path.GetDirectoryName(new Uri(typeof(ProviderHelper).Assembly.CodeBase).LocalPath);
        foreach (string file in Directory.GetFiles(folder, "belnetor.Waage.*.dll"))
        {
            Type[] types;
            try
            {
                types = Assembly.LoadFrom(file).GetTypes();
            }
            catch (Exception)
            {
                continue;
            }
            foreach (Type type in types.Where(t => typeof(ICommunicationProvider).IsAssignableFrom(t) && !t.IsAbstract))
            {
                var attr = type.GetCustomAttributes(typeof(CommProviderArtibute), true).OfType<CommProviderArtibute>().FirstOrDefault();
                if (attr == null || !attr.Browsable)
                    continue;
                result.Add(new ProviderItem
                {
                    Assembly = type.Assembly.GetName().Name + ", " + type.FullName,
                    DisplayName = attr.DisplayName,
                    CommunicationType = attr.CommunicationType
                });
            }
        }
        return result.OrderBy(p => p.DisplayName).ToList();
    }
}
