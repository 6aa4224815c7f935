/*
 * Represents one weekday-and-time entry of a shift-change rhythm, with the parent's Toleranz
 * turned into an earlier and a later bound around Uhrzeit.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.RENROZO
{
    public class SchichtwechselRhythmusItem
    {
        public int ID { get; set; }
        public int SchichtwechselID { get; set; }
        public short Mandant { get; set; }
        public short Wochentag { get; set; }
        public DateTime Uhrzeit { get; set; }
        public int Schichtnummer { get; set; }
        public int SchichtArt { get; set; }
        public DateTime? LetzterWechsel { get; set; }

        /// <summary>
        /// When Parent is null, tolerance counts as zero and both bounds equal Uhrzeit.
        /// </summary>
        [SqlIgnoreProperty]
        public SchichtwechselItem Parent { get; set; }

        [SqlIgnoreProperty]
        public DateTime UhrzeitToleranz
        {
            get
            {
                // Math.Abs keeps this the later bound even for negative Toleranz, e.g. 08:00 with
                // -5 gives 08:05.
                return Uhrzeit.AddMinutes(Math.Abs(Parent?.Toleranz ?? 0));
            }
        }

        [SqlIgnoreProperty]
        public DateTime UhrzeitToleranzNegate
        {
            get
            {
                return Uhrzeit.AddMinutes(Math.Abs(Parent?.Toleranz ?? 0) * -1);
            }
        }

        public SchichtwechselRhythmusItem Clone()
        {
            // Shallow copy: the clone shares the same Parent reference.
            return (SchichtwechselRhythmusItem)MemberwiseClone();
        }
    }
}
