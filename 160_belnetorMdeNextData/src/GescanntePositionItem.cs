/*
 * Holds one scanned position of a mobile document and converts it into a MengePosition that
 * carries a signed quantity, an optional batch entry and an optional serial-number entry. The sign
 * comes from Bestandswirkung, where 0 is treated as -1.
 */
using belnetor.Data;
using Dapper;

// ReSharper disable InconsistentNaming

#pragma warning disable CS8618

namespace belnetor.MdeNext.Data;

public class GescanntePositionItem
{
    public string MachineID { get; set; } = "";

    [SqlIgnoreProperty]
    public int ID { get; set; }

    public short Mandant { get; set; }
    public long MdeBelID { get; set; }
    public int MdeBelPosID { get; set; }
    public string? Artikelnummer { get; set; }
    public int AuspraegungId { get; set; }
    public decimal MengeBasis { get; set; }
    public int LagerPlatzId { get; set; }
    public string? SollBelegMachineId { get; set; }
    public long? SollBelegMdeBelId { get; set; }
    public int? SollBelegMdeBelPosId { get; set; }
    public long? Versandeinheit { get; set; }
    public short? Belegjahr { get; set; }
    public int? StID { get; set; }
    public string? Charge { get; set; }
    public string? MdeBelegKennzeichen { get; set; }
    public short Bestandswirkung { get; set; }


    [SqlIgnoreProperty]
    public short BestandswirkungNotZero => Bestandswirkung == 0 ? (short)-1 : Bestandswirkung;

    public bool IstLagerUmbuchung { get; set; }
    public string? Seriennummer { get; set; }
    public string? Empfaenger { get; set; }

    public MengePosition ToMengePosition()
    {
        var r = new MengePosition
        {
            LagerPlatzId = LagerPlatzId,
            MengeBasis = this.MengeBasis * BestandswirkungNotZero
        };
        // The batch is keyed in lower case but stored with its original spelling; whitespace-only
        // values are skipped. A batch entry carries the same signed quantity as the position.
        if (!string.IsNullOrWhiteSpace(Charge))
            r.Chargen.Add(Charge.ToLower(), new ChargePosition { Charge = Charge, Menge = this.MengeBasis * BestandswirkungNotZero });
        // The serial number gets the same lower-case keying; its entry carries no quantity.
        if (!string.IsNullOrWhiteSpace(Seriennummer))
            r.SerienNrn.Add(Seriennummer.ToLower(), new SerienNrPosition { SerienNr = Seriennummer });
        return r;
    }

    /// <summary>
    /// Every field is a value type or a string, so this shallow copy is fully independent of the
    /// original.
    /// </summary>
    public GescanntePositionItem Clone()
    {
        return (GescanntePositionItem) this.MemberwiseClone();
    }
}
