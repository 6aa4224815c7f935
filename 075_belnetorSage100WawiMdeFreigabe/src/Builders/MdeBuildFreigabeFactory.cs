using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Builders
{
    /// <summary>
    /// The builder for a release run, initialised: production orders (FA) by MdeBuildFreigabePps;
    /// sales documents whose MDE target document type is a shipping one (IstVersandVK) by
    /// MdeBuildFreigabeAbfVersand; all other documents by MdeBuildFreigabeAbf.
    /// </summary>
    public static class MdeBuildFreigabeFactory
    {
        public static IMdeBuildFreigabe CreateMdeBuildFreigabe(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig)
        {
            IMdeBuildFreigabe builder;
            var referenzTyp = (mdeBuildFreigabeConfig.ReferenzTypShortValue ?? "").ToUpper();
            if (referenzTyp == "FA")
                builder = new MdeBuildFreigabePps();
            else if (referenzTyp == "VK" && IstVersand(man, referenzTyp))
                builder = new MdeBuildFreigabeAbfVersand();
            else
                builder = new MdeBuildFreigabeAbf();
            builder.Initialize(man, mdeBuildFreigabeConfig);
            return builder;
        }

        private static bool IstVersand(Mandant man, string referenzTyp)
        {
            var destination = FreigabeHelper.GetFreigabeMdeBelegartenDestination(man, referenzTyp);
            if (destination.Length != 1)
                return false;
            var mdeBelegart = belnetor.Mde.MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), destination[0]);
            return mdeBelegart != null && mdeBelegart.IstVersandVK;
        }
    }
}
