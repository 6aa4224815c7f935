// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionVKZubehoerKennung: the accessory
// flags of a sales position (BelegPosition.VKZubehoerKennung), values as ZubehoerKennung.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum BelegPositionVKZubehoerKennung
    {
        Keine = 0,
        Zubehoer = 16
    }
}
