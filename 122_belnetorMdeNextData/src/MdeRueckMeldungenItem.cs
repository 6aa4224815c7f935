/*
 * Holds one production feedback row with start, end and pause timestamps, and derives durations
 * and state flags from them. RunningDuration measures an open job against the current clock,
 * Duration measures a finished one, and SetDuration goes the other way by computing the end time
 * from a net duration. Each calculation subtracts only one pause interval, from PauseStart to
 * PauseEnde. Short flag columns store true as -1 and false as 0, and bool wrappers expose them.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;

using Newtonsoft.Json;

using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// The five Key properties together identify one row.
    /// </summary>
    [SqlTableInstruction("abaMdeRueckMeldungen")]
    public class MdeRueckMeldungenItem
    {
        /// <summary>
        /// Null until started and after ending. For a start at 08:00, a pause from 10:00 to 10:30
        /// and a current time of 12:00, it gives 3:30. While the pause is still open, it stays
        /// fixed at the time before the pause, here 2:00.
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public TimeSpan? RunningDuration =>
            DateTime.Now.StripMilliseconds() is var currentDateTime && !DatumZeitStart.HasValue ? (TimeSpan?)null :
            DatumZeitEnde.HasValue ? (TimeSpan?)null :
            PauseStart.HasValue ?
                PauseEnde.HasValue ?
                    currentDateTime - DatumZeitStart.GetValueOrDefault() - (PauseEnde.GetValueOrDefault() - PauseStart.GetValueOrDefault()) :
                    PauseStart.GetValueOrDefault() - DatumZeitStart.GetValueOrDefault() :
                currentDateTime - DatumZeitStart.GetValueOrDefault();
        /// <summary>
        /// Milliseconds are stripped before subtracting. For a start at 08:00:00.5, an end at 12:00
        /// and a 30-minute pause, it gives 3:30.
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public TimeSpan? Duration =>
            !DatumZeitStart.HasValue ? (TimeSpan?)null :
            !DatumZeitEnde.HasValue ? (TimeSpan?)null :
            DatumZeitEnde.GetValueOrDefault().StripMilliseconds() -
                DatumZeitStart.GetValueOrDefault().StripMilliseconds() -
                (
                    PauseEnde.HasValue ?
                        PauseEnde.GetValueOrDefault().StripMilliseconds() -
                            PauseStart.GetValueOrDefault().StripMilliseconds() :
                        new TimeSpan(0)
                );
        [SqlIgnoreProperty]
        [JsonIgnore]
        public bool IsRunning => DatumZeitStart.HasValue && !DatumZeitEnde.HasValue;
        /// <summary>
        /// Paused means a pause has begun but not ended on a job that is still open.
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public bool IsPaused => IsRunning && PauseStart.HasValue && !PauseEnde.HasValue;
        [SqlIgnoreProperty]
        [JsonIgnore]
        public bool IsMultiplePauseStart { get; set; }
        /// <summary>
        /// Unlike the computed members, this flag has no JsonIgnore, so it is still serialized to
        /// JSON.
        /// </summary>
        [SqlIgnoreProperty]
        public bool New { get; set; }
        /// <summary>
        /// A null position leaves the item unchanged. A blank operation resource number falls back
        /// to the position's resource number.
        /// </summary>
        public void SetFaBelegPosition(FaBelegPositionItem faPosItem)
        {
            if (faPosItem is null) return;

            this.ReferenzBelPosID = faPosItem.BelPosID;
            this.Arbeitsplatznummer = !string.IsNullOrWhiteSpace(faPosItem.RessourceNummerAg) ? faPosItem.RessourceNummerAg : faPosItem.RessourceNummer;
            this.ReferenzBelPosIdAg = faPosItem.BelAGPosID;
        }
        /// <summary>
        /// Reverses Duration by adding the pause back. For a start at 08:00, a pause from 10:00 to
        /// 10:30 and a duration of 3:00, the end becomes 11:30. It throws if the job was never
        /// started.
        /// </summary>
        public void SetDuration(TimeSpan? duration)
        {
            if (!duration.HasValue) DatumZeitEnde = default;
            if (!DatumZeitStart.HasValue) throw new InvalidOperationException("Not Started");
            var pauseDuration = new TimeSpan(0);
            if (PauseEnde.HasValue)
            {
                pauseDuration = PauseEnde.GetValueOrDefault() - PauseStart.GetValueOrDefault();
            }
            DatumZeitEnde = DatumZeitStart + pauseDuration + duration;
        }
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string MachineID { get; set; }
        [Key]
        public long MdeRueckMeldungID { get; set; }
        [Key]
        public int ReferenzBelID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        public string MdeBelegkennzeichen { get; set; }
        public string MdeErfasserStart { get; set; }
        public string MdeErfasserEnde { get; set; }
        public short? Typ { get; set; }
        public string Arbeitsplatznummer { get; set; }
        public string Mitarbeiternummer { get; set; }
        public short? IstRuesten { get; set; }
        public int? ReferenzBelPosIdAg { get; set; }
        /// <summary>
        /// Any stored value other than -1 reads as false.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? IstRuestenBool
        {
            get => IstRuesten is null ? (bool?)null : IstRuesten == -1;
            set
            {
                if (value is null) IstRuesten = (short?)null;
                else if (value.GetValueOrDefault()) IstRuesten = -1;
                else IstRuesten = 0;
            }
        }
        public DateTime? DatumZeitStart { get; set; }
        public DateTime? DatumZeitEnde { get; set; }
        public DateTime? PauseStart { get; set; }
        public DateTime? PauseEnde { get; set; }
        public decimal? Menge { get; set; }
        public decimal? MengeGut { get; set; }
        public short IstEnde { get; set; }
        [SqlIgnoreProperty]
        public bool IstEndeBool
        {
            get => IstEnde == -1;
            set
            {
                if (value)
                    IstEnde = -1;
                else
                    IstEnde = 0;
            }
        }
        public string Stillstandnummer { get; set; }
        public int? FARueckMeldungID { get; set; }
        public string BatchId { get; set; }

        /// <summary>
        /// Makes a shallow copy of all properties.
        /// </summary>
        public MdeRueckMeldungenItem Clone()
        {
            return (MdeRueckMeldungenItem)MemberwiseClone();
        }
    }
}
