/*
 * Extends the build engine contract with a settable PalettenManager, so palette-aware engines can
 * expose the manager they use.
 */
using belnetor.Sage100.Pps.Fremdfertigung.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;

namespace belnetor.Sage100.Pps.Fremdfertigung.RENROZO.Builders
{
    public interface IPpsFfBuildEnginePaletten : IPpsFfBuildEngine
    {
        #region properties

        PalettenManager PalettenManager { get; set; }

        #endregion properties
    }
}
