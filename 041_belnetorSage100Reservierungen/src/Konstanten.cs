namespace belnetor.Sage100.Reservierungen
{
    /// <summary>
    /// Compile-time constants are copied into every referencing assembly, so changing a value here
    /// only takes effect in code that is rebuilt against it.
    /// </summary>
    public static class Konstanten
    {
        #region Security

        public const string SecurityAppNameReservierungen   = "Reservierungen";
        /// <summary>
        /// Compared with the revision in the licence registration; raising it changes which
        /// registered licence the add-in accepts.
        /// </summary>
        public const short  SecurityAppRevision             = 7;
        public const bool   SecurityAppSupportsLightVersion = true;
        public const bool   SecurityAppClientLic = false;

        #endregion
        
               public struct ErfassungsParameter
        {
            /// <summary>
            /// These strings are stored setting names; renaming one orphans values already saved
            /// under the old name.
            /// </summary>
            public const string ShowReservierungenVorhanden = "ShowReservierungenVorhanden";
            public const string CheckKundenAnalysen         = "CheckKundenAnalysen";
            public const string Sortierung                  = "Sortierung";
        }

        public struct GarritixPropertyKeys
        {
            /// <summary>
            /// Struktur für GARRITIX-PropertyKeys auf Beleg-Ebene
            /// </summary>
            public struct Beleg
            {
                /// <summary>
                /// Must match FaBeleg.BelnetorIstReservierung exactly: the same key marks both sales
                /// and production documents as reservations.
                /// </summary>
                public const string BelnetorIstReservierung = "belnetorIstReservierung";
            }

            /// <summary>
            /// Struktur für GARRITIX-PropertyKeys auf Belegpositions-Ebene
            /// </summary>
            public struct BelegPosition
            {
                public const string BelnetorCancelAfterUpdate            = "BelnetorCancelAfterUpdate";
                public const string ReservierungenErfassungStuecklisteKey = "belnetorReservierungenErfassungStueckliste";
            }

            /// <summary>
            /// Struktur für GARRITIX-PropertyKeys auf Fertigungsbeleg-Ebene
            /// </summary>
            public struct FaBeleg
            {
                /// <summary>
                /// Same string as Beleg.BelnetorIstReservierung; renaming one without the other
                /// splits the reservation marker.
                /// </summary>
                public const string BelnetorIstReservierung   = "belnetorIstReservierung";
            }
        }

        /// <summary>
        /// Benutzerfelder-Struktur
        /// </summary>
        public struct Benutzerfelder
        {
            /// <summary>
            /// Struktur für Klassennamen
            /// </summary>
            public struct Klassen
            {
                public const string ClassNameCharge  = "Charge";
            }
        }

        /// <summary>
        /// Struktur für Konstanten des Fertigungsbelegs
        /// </summary>
        public struct FaBelegConst
        {
            public const string FaBelegBelegkennzeichen         = "FA";
            public const string FaBelegBelegart                 = "Fertigungsauftrag";
        }
    }
}
