/*
 * Enums for period locking; the SperrModus value is read from the Mandant property whose key is
 * MandantProperty.ModusPeriodenSperrung.
 */
using System;

namespace belnetor.Sage100.Wawi.Extension
{
    public class Enum
    {
        public enum SperrModus : int
        {
            BenutzerDefiniert = 2,
            OLStandard = 1
        }

        public enum MandantProperty : int
        {
            ModusPeriodenSperrung = 250204305
        }

        public enum SperrTyp : int
        {
            Sperren = 1,
            Entsperren = 2
        }
    }
}
