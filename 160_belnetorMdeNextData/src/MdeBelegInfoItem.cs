/*
 * Builds a flat, read-side view of an MdeBeleg. FromMdeBeleg copies the header fields and expands
 * every flattened position into position info items. BelegStatus derives a state from the Status
 * and IstVerarbeitet codes each time it is read.
 */
namespace belnetor.MdeNext.Data;

public class MdeBelegInfoItem
{
    public string MachineID { get; set; } = "";

    public short Mandant { get; set; }

    public int SessionID { get; set; }

    public long MdeBelID { get; set; }

    public string? MdeBelegart { get; set; }

    public string? Referenznummer { get; set; }

    public string? BelegnummerELBELOR { get; set; }

    public short IstVerarbeitet { get; set; }

    public short? Status { get; set; }

    public string? Empfaenger { get; set; }

    public string? MdeFehler { get; set; }

    public string? MdeWarnungen { get; set; }

    public List<MdeBelegPositionInfoItem> Positionen { get; set; } = new();

    /// <summary>
    /// Computed on every read, never stored. Status 1 with IstVerarbeitet 0 gives Error. A
    /// non-null, nonzero Status with IstVerarbeitet -1 gives Unknown. Every other pair gives
    /// NichtVerarbeitet when IstVerarbeitet is 0 and Verarbeitet otherwise, so Status 2 with 0 is
    /// NichtVerarbeitet and a null Status with -1 is Verarbeitet.
    /// </summary>
    public BelegStatus BelegStatus
    {
        get
        {
            if ((Status.GetValueOrDefault() == 0 || IstVerarbeitet != -1) && !(Status == 1 && IstVerarbeitet == 0))
            {
                return IstVerarbeitet == 0 ? BelegStatus.NichtVerarbeitet : BelegStatus.Verarbeitet;
            }

            if (Status == 1 && IstVerarbeitet == 0)
            {
                return BelegStatus.Error;
            }

            return BelegStatus.Unknown;
        }
    }
    
    public static MdeBelegInfoItem FromMdeBeleg(MdeBeleg mdeBeleg)
    {
        var item = new MdeBelegInfoItem
        {
            Mandant = mdeBeleg.Mandant,
            MachineID = mdeBeleg.MachineID,
            SessionID = mdeBeleg.SessionID,
            MdeBelID = mdeBeleg.MdeBelID,
            MdeBelegart = mdeBeleg.MdeBelegart,
            Referenznummer = mdeBeleg.Referenznummer,
            BelegnummerELBELOR = mdeBeleg.BelegnummerELBELOR,
            IstVerarbeitet = mdeBeleg.IstVerarbeitet,
            Status = mdeBeleg.Status,
            Empfaenger = mdeBeleg.Empfaenger,
            MdeFehler = mdeBeleg.MdeFehler,
            MdeWarnungen = mdeBeleg.MdeWarnungen
        };

        // One position can yield several info items, so AddRange appends them all in order to the
        // list the initializer started empty.
        foreach (var position in mdeBeleg.PositionenFlattern())
        {
            item.Positionen.AddRange(MdeBelegPositionInfoItem.FromMdeBelegPosition(position));
        }

        return item;
    }
}
