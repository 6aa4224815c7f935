// Own type the first commit names but does not hold (063): the macro variable names of the label screens; the names the
// folder also writes out ("_Methode", "_Bericht", "_Drucker", "_DruckjobId", "_DruckjobSubId") are the same variables.
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public static class CommonParameters
    {
        public const string METHODE = "_Methode";
        public const string _A0KONTO = "_A0Konto";
        public const string _ADRESSETIKETTENDRUCKEN = "_AdressEtikettenDrucken";
        public const string _ANZAHL = "_Anzahl";
        public const string _ANZAHLETIKETTENAENDERBAR = "_AnzahlEtikettenAenderbar";
        public const string _ARTIKELETIKETTENDRUCKEN = "_ArtikelEtikettenDrucken";
        public const string _BELEGKENNZEICHEN = "_Belegkennzeichen";
        public const string _BELID = "_BelID";
        public const string _BERICHT = "_Bericht";
        public const string _CONNID = "_ConnId";
        public const string _DRUCKER = "_Drucker";
        public const string _DRUCKJOBID = "_DruckjobId";
        public const string _DRUCKJOBSUBID = "_DruckjobSubId";
        public const string _ERFASSUNGSART = "_Erfassungsart";
        public const string _NURFERTIGARTIKELDRUCKEN = "_NurFertigartikelDrucken";
        public const string _OHNENACHFRAGEDRUCKEN = "_OhneNachfrageDrucken";
        public const string _VORSCHAU = "_Vorschau";
    }
}
