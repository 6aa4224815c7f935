using System;
using System.Reflection;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Shared.Tools;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public static class PrebilderPipelineFactoryPaletten
    {
        /// <summary>
        /// The inter-company pallet module counts as present only if its DLL sits beside this
        /// assembly.
        /// </summary>
        private static bool HasInterCompany()
        {
            var executionDir = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            executionDir = System.IO.Path.Combine(executionDir, "belnetor.Sage100.InterCompany.Paletten.dll");
            return System.IO.File.Exists(executionDir);
        }

        private static IPreBuilder CreateICPalettenSyncPrebuilder()
        {
            // The type is created by name, so no compile-time reference to the inter-company
            // assembly is needed.
            const string typeName = "belnetor.Sage100.InterCompany.Paletten, belnetor.Sage100.InterCompany.Paletten.PalettenSyncPrebuilder";
            var instance = ReflectionHelper.Create(typeName) ?? throw new ArgumentException("Failed to initialize '" + typeName + "'");
            if (instance is not IPreBuilder resultInstance)
                throw new ArgumentException("'" + typeName + "' does not implement interface IMdeBuildEngine");
            return resultInstance;
        }
    }
}
