/*
 * Groups the program's enumerations as types nested inside one class, referenced as abaEnum.Name.
 */
namespace belnetor.AbsatzplanKI
{
    public class abaEnum
    {
        public enum AbsatzplanExportFilterModus { Alle = 1, Auswahl = 2, Filter = 3 }
        /// <summary>
        /// Starts at 0 with Vorhersage; the other values name the models that also appear as
        /// properties of VorhersageImportSubItem, and RF has no entry.
        /// </summary>
        public enum AbsatzplanImportKIMethode
        {
            Vorhersage = 0,
            EnsembleMean = 1,
            ARIMA = 2,
            SARIMAX = 3,
            HWES = 4,
            XGB = 5,
            DeepLearning = 6,
            GAM = 7,
        }
        public enum AbsatzplanImportModus { PlanErweitern = 1, PlanErweiternAuswahl = 2, PlanAnlage = 3 }
        public enum AbsatzplanIntervallArten { None = 0, Jahr = 1, Quartal = 2, Monat = 3, OfficeLinePeriode = 4, Woche = 5, Tag = 6 }
        public enum AbsatzplanIntervallStartArten { None = 0, Beginn = 1, Mitte = 2, Ende = 3 }
        public enum AbsatzplanPlanarten { Temporaer = 0, Operativ = 1, }
        public enum AbsatzplanTransferModus { Export = 1, Import = 2 }
        public enum AbsatzplanUmsatzExportModus { VKUmsatzGesamt = 1, VKUmsatzNurAktion = 2, VKUmsatzOhneAktion = 3, LagerUmsatz = 4 }
        /// <summary>
        /// Numbered from 1, this lists fewer columns than the sub-item holds: there are no entries
        /// for GAM, BestesModell or RF.
        /// </summary>
        public enum AbsatzplanVorhersageColumns
        {
            ID = 1,
            Date = 2,
            Vorhersage = 3,
            Artikelnummer = 4,
            AuspraegungsID = 5,
            EnsembleMean = 6,
            ARIMA = 7,
            SARIMAX = 8,
            HWES = 9,
            XGB = 10,
            DeepLearning = 11
        }
    }
}
