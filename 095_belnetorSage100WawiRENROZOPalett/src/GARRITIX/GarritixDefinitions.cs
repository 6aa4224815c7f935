/*
 * Holds the three constant context names used for the shipping-unit main container: one to load it
 * and one for each direction of its proxy.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX
{
  public static class GarritixDefinitions
  {
    public const string GarritixContextVersandeinheitMainContainerLoad = "belnetorVersandeinheitMainContainerLoad";
    public const string GarritixContextVersandeinheitMainContainerProxyVersandeinheitToContainer = "belnetorVersandeinheitMainContainerProxyVersandeinheitToContainer";
    public const string GarritixContextVersandeinheitMainContainerProxyContainerToVersandeinheit = "belnetorVersandeinheitMainContainerProxyContainerToVersandeinheit";
  }
}
