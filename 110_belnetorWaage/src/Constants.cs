/*
 * Enumerates weighing reference kinds; None is -1, so the others count from zero.
 */
namespace belnetor.Waage.Core;

public static class Constants
{
    public enum WiegungReferenceType
    {
        None = -1,
        AbfBelegEK,
        AbfBelegVK,
        PPSRueckmeldung,
        LagerBuchung
    }
}
