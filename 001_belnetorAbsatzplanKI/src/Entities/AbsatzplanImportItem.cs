/*
 * Plain data holder for one plan import: the chosen import mode and forecast method, plus the
 * plan's header values such as number, texts, plan type, interval settings, period, active flag,
 * and the users and dates of creation and change, most of which may be null.
 */
using System;

namespace belnetor.AbsatzplanKI.Entities
{
    public class AbsatzplanImportItem
    {
        public abaEnum.AbsatzplanImportModus ImportModus;
        public abaEnum.AbsatzplanImportKIMethode ImportKIMethode;

        public string Plannummer;
        public string PlannummerAuswahl;
        public string Matchcode;
        public string Bezeichnung1;
        public string Bezeichnung2;
        public abaEnum.AbsatzplanPlanarten Planart;
        public abaEnum.AbsatzplanIntervallArten Intervallart;
        public abaEnum.AbsatzplanIntervallStartArten IntervallStartArt;
        public DateTime? Planstart;
        public DateTime? Planende;
        public bool? Aktiv;
        public string ErstelltBenutzer;
        public DateTime? ErstelltDatum;
        public string GeaendertBenutzer;
        public DateTime? GeaendertDatum;
    }

}
