// Stand-in for the Renlarex host: the factory of the RealTimeData providers (Renlarex.Shared.RealTimeData.Core.Provider).
// The metadata provider reads the screen parts of the company database (USysRtdParts: a package's details name it in
// MasterName).
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Expressions;

namespace Renlarex.Shared.RealTimeData.Core.Provider
{
    public static class Providers
    {
        public static IMetadataProvider CreateMetadataProvider(Renlarex.Shared.RealTimeData.Common.ApplicationContext context) => new MetadataProvider();

        private class MetadataProvider : IMetadataProvider
        {
            public IEnumerable<Part> GetParts(bool withDetails, PartType partType, LogicalAndExpression filter, Renlarex.Shared.RealTimeData.Common.ApplicationContext context)
            {
                if (filter != null && !filter.IsTrue) return new List<Part>();
                var parts = Read(context, "PartType = @v", (int)partType);
                if (withDetails)
                    foreach (var package in parts.OfType<MasterDetailPart>())
                        package.DetailParts.AddRange(Read(context, "MasterName = @v", package.Name));
                return parts;
            }

            public Part GetPart(string fullName, PartType partType, Renlarex.Shared.RealTimeData.Common.ApplicationContext context)
                => Read(context, "FullName = @v", fullName).FirstOrDefault(p => p.PartType == partType);

            private static List<Part> Read(Renlarex.Shared.RealTimeData.Common.ApplicationContext context, string where, object value)
            {
                var list = new List<Part>();
                using (var cmd = context.Mandant.MainDevice.GenericConnection.NewCommand("SELECT Name, FullName, PartType, Title, KeyValue, PartnerId, PackageId FROM USysRtdParts WHERE " + where + " ORDER BY Name"))
                {
                    GenericDevice.AddParameter(cmd, "v", value);
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                        {
                            var type = (PartType)System.Convert.ToInt32(r["PartType"]);
                            var part = type == PartType.Package ? new MasterDetailPart() : new Part();
                            part.Name = r["Name"] as string; part.FullName = r["FullName"] as string; part.PartType = type;
                            part.Title = r["Title"] as string; part.KeyValue = r["KeyValue"] as string;
                            part.PartnerId = r["PartnerId"] as string; part.PackageId = r["PackageId"] as string;
                            list.Add(part);
                        }
                }
                return list;
            }
        }
    }
}
