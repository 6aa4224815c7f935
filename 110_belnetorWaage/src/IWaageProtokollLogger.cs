/*
 * Stores weighing records and finds them by record id or reference-weight id.
 */
namespace belnetor.Waage.Core;

public interface IWaageProtokollLogger
{
    int Log(ProtokollItem item);
    ProtokollItem GetProtokollItem(int protokollId);
    ProtokollItem GetProtokollItemByReferenzGewicht(string referenzGewichtId);
}
