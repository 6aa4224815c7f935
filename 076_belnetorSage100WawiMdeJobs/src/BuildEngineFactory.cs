/*
 * Creates MDE build engines by reflection from an "assembly, type" string and hands them a Beleg
 * to work on. The public CreateBuildEngine splits the string. When the RVB feature is present, it
 * first tries a pallet variant silently, then falls back to the plain type through the private
 * overload, which throws on failure unless told to be silent. GetBuildEngine may redirect the
 * Beleg to the fixed Sammelbeleg splitter type, creates the engine and calls Initialize on it with
 * the Mandant, year and Beleg.
 */
using belnetor.Mde;
using System;
using belnetor.Sage100.Wawi.Mde.Builders;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Shared.Tools;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    public static class BuildEngineFactory
    {
        private static IMdeBuildEngine CreateBuildEngine(string assemblyName, string typeName, bool silent)
        {
            try
            {
                var assemblyType = String.Join(",", new string[] { assemblyName, typeName });
                object innerObject = ReflectionHelper.Create(assemblyType);

                // In silent mode a null object is not reported here; it falls through to the
                // interface check below, whose exception the catch turns into a null return.
                if (!silent && innerObject == null) throw new ArgumentException("Failed to initialize '" + assemblyType + "'");

                var result = innerObject as IMdeBuildEngine;

                if (result == null) throw new ArgumentException("'" + assemblyType + "' does not implement interface IMdeBuildEngine");

                return result;
            }
            catch
            {
                if (!silent) throw;
                return null;
            }
        }

        public static IMdeBuildEngine CreateBuildEngine(string type, bool tryRetrievePalettenVersion = true)
        {
            // Exactly one comma is accepted, so a string with further parts such as version or
            // culture is rejected.
            var split = type.Split(new char[] { ',' });

            if (split.Length != 2)
                throw new ArgumentException("Not supported type format: '" + type + "'");

            var assemblyName = split[0].Trim();
            var typeName = split[1].Trim();

            // With the RVB feature present, a pallet variant in the ".RENROZO" assembly with
            // "Paletten" appended to the type name is tried first, silently; e.g. "X, X.Build"
            // becomes "X.RENROZO, X.RENROZO.BuildPaletten". The plain type is used if that fails.
            if (tryRetrievePalettenVersion && BasicFunctions.HasRVB() && !assemblyName.EndsWith("RENROZO"))
            {
                var result = CreateBuildEngine(assemblyName + ".RENROZO", typeName.Replace(assemblyName, assemblyName + ".RENROZO") + "Paletten", true);
                if (result != null) return result;
            }

            return CreateBuildEngine(assemblyName ?? "", typeName ?? "", false);
        }

        public static IMdeBuildEngine GetBuildEngine(string type, Mandant man, short belegjahr, MdeBeleg mdeBeleg, bool autoverarbeiten)
        {
            //versuch Belegartwechsel, man kann Wareneingang und Warenausgang ohne RefBelid machen
            if (!mdeBeleg.IstSammelbeleg && mdeBeleg.ReferenzBelID == -1 && (mdeBeleg.Positionen.Count == 0)) mdeBeleg.IstSammelbeleg = true;

            // Every Sammelbeleg, including one just flagged above, is built by the fixed splitter
            // type, whatever type the caller passed.
            if (mdeBeleg.IstSammelbeleg)
                type = "belnetor.Sage100.Wawi.Mde, belnetor.Sage100.Wawi.Mde.Builders.MdeBuildSammelbelegSplitter";

            var engine = CreateBuildEngine(type, true);
            if (engine != null)
                engine.Initialize(man, belegjahr, mdeBeleg, null, autoverarbeiten);

            return engine;
        }
    }
}
