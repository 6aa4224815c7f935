/*
 * Plain data holder for one device record and its app; its only logic is the constructor default.
 */
using System;

namespace belnetor.Mde
{
    public class MdeDevice
    {
        public string MachineID { get; set; }

        public string Schluessel { get; set; }
        public string AppName { get; set; }
        public string AppVersion { get; set; }
        public string Bearbeiter { get; set; }
        public string Abonnement { get; set; }
        public string Hersteller { get; set; }
        public string Modell { get; set; }
        public DateTime? DatumLetzteAnmeldung { get; set; }
        public string DefaultEmpfaenger { get; set; }
        public string IpAddress { get; set; }

        public Int16 CabMajor { get; set; }
        public Int16 CabMinor { get; set; }
        public Int16 CabBuild { get; set; }
        public string CabRevision { get; set; }

        /// <summary>
        /// Starts DatumLetzteAnmeldung at the smallest DateTime value with UTC kind instead of
        /// null, so a new instance always carries a value even though the property is nullable.
        /// </summary>
        public MdeDevice()
        {
            DatumLetzteAnmeldung = new DateTime(1, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        }
    }
}
