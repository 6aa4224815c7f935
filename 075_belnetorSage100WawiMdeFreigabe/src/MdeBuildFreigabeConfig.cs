using System;

namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
    /// <summary>
    /// Settings of one release run, filled by the scheduled tasks (006), the release jobs (076)
    /// and the release macros (077) and read by the builders.
    /// </summary>
    public class MdeBuildFreigabeConfig
    {
        public string ReferenzTyp { get; set; }
        public string ReferenzTypShortValue { get; set; }
        public string FreigabeSicht { get; set; }
        public bool ManuelleMenge { get; set; }
        public bool PrintAbfBeleg { get; set; }
        public bool PrintFreigabeBeleg { get; set; }
        public string PrinterFreigabeBeleg { get; set; }
        public bool NoCheckKreditlimit { get; set; }
        public bool NoCheckLiefersperre { get; set; }
        public bool CreateSemaphore { get; set; }
        public bool Sammelfreigabe { get; set; }
        public BelegfreigabeAutomatischModus AutoFreigabeMode { get; set; }
        public BelegPositionFreigabeModus PositionFreigabeMode { get; set; }
        public BelegPositionLieferterminCheckMode CheckLieferterminMode { get; set; }
        public DateTime LieferterminMax { get; set; }
        public bool MdeBelegkennzeichenChangeAllowed { get; set; }
    }
}
