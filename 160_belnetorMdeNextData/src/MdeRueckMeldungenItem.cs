/*
 * Holds one row of the abaMdeRueckMeldungen table and derives elapsed times from its start, end
 * and single pause timestamps. RunningDuration covers a record that is still open, Duration covers
 * a closed one, and SetDuration works backwards from a duration to set the end time. The
 * properties marked SqlIgnoreProperty are calculated or kept only in memory.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaMdeRueckMeldungen")]
public class MdeRueckMeldungenItem
{

    [SqlIgnoreProperty]
    public TimeSpan? RunningDuration
    {
        get
        {
            // Returns null unless the record is started but not ended. While a pause is open, the
            // time stays fixed at the pause start. Once the pause has ended, its length is
            // subtracted: start 8:00, pause 9:00–9:15, now 10:00 gives 1:45.
            var now = DateTime.Now;
            if (DatumZeitStart == null) return null;
            if (DatumZeitEnde != null) return null;
            if (PauseStart != null)
            {
                if (PauseEnde != null)
                    return now - DatumZeitStart.Value - (PauseEnde.Value - PauseStart.Value);
                return PauseStart.Value - DatumZeitStart.Value;
            }
            return now - DatumZeitStart.Value;
        }
    }

    [SqlIgnoreProperty]
    public TimeSpan? Duration
    {
        get
        {
            // Seconds-level difference with the pause removed: start 8:00, end 10:00, pause
            // 9:00–9:15 gives 1:45.
            if (DatumZeitStart == null)
                return null;
            if (DatumZeitEnde == null)
                return null;
            var pause = new TimeSpan();
            if (PauseEnde != null)
                pause = PauseEnde.Value.StripMilliseconds() - PauseStart.GetValueOrDefault().StripMilliseconds();
            return (DatumZeitEnde.Value.StripMilliseconds() - DatumZeitStart.Value.StripMilliseconds()) - pause;
        }
    }

    [SqlIgnoreProperty]
    public bool IsRunning => DatumZeitStart != null && DatumZeitEnde == null;

    /// <summary>
    /// Only a running record can count as paused.
    /// </summary>
    [SqlIgnoreProperty]
    public bool IsPaused => IsRunning && PauseStart != null && PauseEnde == null;

    [SqlIgnoreProperty]
    public bool IsMultiplePauseStart { get; set; }

    [SqlIgnoreProperty]
    public bool New { get; set; }

    /// <summary>
    /// Copies position, work-centre resource and operation IDs; a null item leaves the record
    /// unchanged.
    /// </summary>
    public void SetFaBelegPosition(FaBelegPositionItem faPosItem)
    {
        if (faPosItem == null)
            return;
        ReferenzBelPosID = faPosItem.BelPosID;
        Arbeitsplatznummer = faPosItem.RessourceNummer;
        ReferenzBelPosIdAG = faPosItem.BelAGPosID;
    }

    /// <summary>
    /// Inverse of Duration: start 8:00, a 15-minute pause and 1:45 give end 10:00. A null duration
    /// leaves the end null, because lifted addition with null yields null.
    /// </summary>
    public void SetDuration(TimeSpan? duration)
    {
        if (duration == null)
            DatumZeitEnde = null;

        if (DatumZeitStart == null)
            throw new InvalidOperationException("Not Started");

        TimeSpan pause = new TimeSpan();
        if (PauseEnde != null)
            pause = PauseEnde.Value - PauseStart.GetValueOrDefault();

        DatumZeitEnde = DatumZeitStart + pause + duration;
    }

    /// <summary>
    /// Together with the next three keys and MachineID, this forms the five-part composite key.
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    [Key]
    public long MdeRueckMeldungID { get; set; }

    [Key]
    public int ReferenzBelID { get; set; }

    [Key]
    public int ReferenzBelPosID { get; set; }

    public string MdeErfasserStart { get; set; } = "";

    public string MdeErfasserEnde { get; set; }

    public short? Typ { get; set; }

    public string Arbeitsplatznummer { get; set; }

    public string Mitarbeiternummer { get; set; }
    public short? IstRuesten { get; set; }

    /// <summary>
    /// -1 maps to true, and any other non-null value maps to false; writing false stores 0.
    /// </summary>
    [SqlIgnoreProperty]
    public bool? IstRuestenBool { get => IstRuesten == null ? null : IstRuesten == -1; set => IstRuesten = value == null ? null : (short?)(value == true ? -1 : 0); }

    public DateTime? DatumZeitStart { get; set; }

    public DateTime? DatumZeitEnde { get; set; }

    public DateTime? PauseStart { get; set; }

    public DateTime? PauseEnde { get; set; }

    public decimal? Menge { get; set; }

    public decimal? MengeGut { get; set; }

    public short IstEnde { get; set; }

    /// <summary>
    /// Non-nullable counterpart using the same -1/0 encoding.
    /// </summary>
    [SqlIgnoreProperty]
    public bool IstEndeBool { get => IstEnde == -1; set => IstEnde = (short)(value == true ? -1 : 0); }


    [Key] //MachineID
    public string MachineID { get; set; } = "";

    public string Stillstandnummer { get; set; }

    public int? FARueckMeldungID { get; set; }

    public int? ReferenzBelPosIdAG { get; set; }

    public string MdeBelegkennzeichen { get; set; }

    public string BatchId { get; set; }

    /// <summary>
    /// A shallow copy, independent here because every property is a value type or an immutable
    /// string.
    /// </summary>
    public MdeRueckMeldungenItem Clone()
    {
        return (MdeRueckMeldungenItem)MemberwiseClone();
    }
}
