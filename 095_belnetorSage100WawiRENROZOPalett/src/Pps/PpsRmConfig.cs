/*
 * Holds the pallet withdrawal settings for production feedback that PpsRmData.GetConfig fills from
 * mandant properties.
 */
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
    public class PpsRmConfig
    {
        public bool EntnahmeOhneNveZulaessig { get; set; }
        public List<belnetor.Shared.FreigabeStatus> FreigabeStatus { get; set; }
        public belnetor.RENROZO.Paletten.PalettenEntnahmeMode PalettenEntnahmeMode { get; set; }
        public bool AllLager { get; set; }
    }
}
