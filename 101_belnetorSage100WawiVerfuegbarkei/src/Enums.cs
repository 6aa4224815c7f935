namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    /// <summary>
    /// Option lists for the availability add-on; enums without explicit values number from zero in
    /// declaration order, so reordering members changes any stored integer.
    /// </summary>
    public static class Enums
    {
        /// <summary>
        /// Enum AktualisierungLieferterminInBeleg
        /// </summary>
        public enum AktualisierungLieferterminInBeleg
        {
            KeineAktualisierung,
            SpaetesterLieferterminAusBelegPosition,
            FruehsterLieferterminAusBelegPosition,
        };

        /// <summary>
        /// Enum AnzeigeFixterminModus
        /// </summary>
        public enum AnzeigeFixterminModus
        {
            KeineAnzeige,
            AnzeigeImmer,
            AnzeigeKundenbezogen,
        };

        /// <summary>
        /// Enum AnzeigeFreigabeStatusCharge
        /// </summary>
        public enum AnzeigeFreigabeStatusCharge
        {
            /// <summary>
            /// Explicit values, with -1 meaning no filter; keep the numbers fixed since settings
            /// may store them as integers.
            /// </summary>
            AlleChargen = -1,               // all charges
            Freigegeben = 0,                // released
            FreigegebenUndSonderfreigabe = 1,     // released + special release
            FreigegebenUndSonderfreigabeUndUngeprueft = 2,     // releaed + special release + untested
            FreigegebenUndUngeprueft = 3,   // released + untested
        };

        /// <summary>
        /// Enum ArtikelLieferkennzeichen
        /// </summary>
        public enum ArtikelLieferkennzeichen
        {
            /// <summary>
            /// Only these two delivery codes are named; values match the codes, so casting another
            /// integer gives an unnamed member.
            /// </summary>
            Lieferkennzeichen3 = 3,  // delivery id 3
            Lieferkennzeichen9 = 9,  // delivery id 9
        }

        /// <summary>
        /// Enum AutomatischeErmittlungLiefertermin
        /// </summary>
        public enum AutomatischeErmittlungLiefertermin
        {
            /// <summary>
            /// Declaration order sets the values 0 to 3; new modes belong at the end.
            /// </summary>
            NichtZulaessig,  // not allowed
            AutomatischMitNachfrage,  // automatic with asking
            VorschlagBeiNichtErmittlung,  // suggestion if no liefertermine available
            AutomatischOhneNachfrage,  // automatic without asking
        }

        /// <summary>
        /// Enum BedarfsdeckerModus
        /// </summary>
        public enum BedarfsdeckerModus
        {
            /// <summary>
            /// Zero means no demand cover, so a default-initialised field selects this member.
            /// </summary>
            KeinBedarfsdecker,
            Bestellung,  // purchase
            Fertigungsauftrag,  // production order
            DispoStapelEinkauf,  // dispo stack purchase
            DispoStapelProduktion,   // dispo stack production
            // name of the RealTimeData (128): the dialog's default, no coverer
            Heute = KeinBedarfsdecker,
        }

        /// <summary>
        /// Enum BelegCheckMode
        /// </summary>
        public enum BelegCheckMode
        {
            /// <summary>
            /// None is zero and therefore the default when no check mode was set.
            /// </summary>
            None,
            Transform,
            Save,
            PosEingabe,
            PosManualCheck,
            // name of the GARRITIX handler (102) for BelegCheckEditPosition (76)
            EditPosition = PosEingabe,
            // names of the RealTimeData (128): the check after a transform
            BeiPositionenausmengung = Transform,
            Verfuegbarkeit = Transform,
        };

        /// <summary>
        /// Enum FixterminAbfrageModus
        /// </summary>
        public enum FixterminAbfrageModus : short
        {
            /// <summary>
            /// Backed by short; casts from wider integers must stay within the short range.
            /// </summary>
            None,
            Immer,
            Kundenbezogen,
        }

        /// <summary>
        /// Enum HinweistextBeiTeilmenge
        /// </summary>
        public enum HinweistextBeiTeilmenge
        {
            KeinHinweis,
            Hinweistext,
        }

        /// <summary>
        /// Enum LieferscheinVerschiebungStatus
        /// </summary>
        public enum LieferscheinVerschiebungStatus : short
        {
            /// <summary>
            /// Short-backed; Vorbereitet is zero and so the default state.
            /// </summary>
            Vorbereitet,
            Bestaetigt,
            RecalcInErfassung,
            // names of the RealTimeData (128): the macro saves, the entry recalculates
            Execute = Bestaetigt,
            InArbeit = RecalcInErfassung
        }

        /// <summary>
        /// Enum PruefModusVerfuegbarkeitPps
        /// </summary>
        public enum PruefModusVerfuegbarkeitPps
        {
            KeinePruefung,
            FehlerBeiNichtVerfuegbarerMenge,
            FehlerBeiNichtVerfuegbarerMengeUndWiederbeschaffungszeit,
        }

        /// <summary>
        /// Enum PruefebeneVerfuegbarkeit
        /// </summary>
        public enum PruefebeneVerfuegbarkeit
        {
            /// <summary>
            /// Starts at 1, so a default zero value matches no member and should be treated as
            /// unset.
            /// </summary>
            AktuellerArtikelUndInhalteHSL = 1,  // current article and hsl contents
            AktuellerArtikelUndInhalteHSLOderRL = 2,  // current article and hsl or pl contents
            InhalteHSLOderRL = 3,  // hsl or pl contents
        }

        /// <summary>
        /// Enum PruefungVerfuegbarkeit
        /// </summary>
        public enum PruefungVerfuegbarkeit
        {
            /// <summary>
            /// Zero is no check; the later members act progressively more strongly on the line,
            /// from a warning to direct deletion.
            /// </summary>
            KeinePruefung,
            Hinweismeldung,  // just warning
            LoeschenNachAbfrage,  // delete after asking
            LoeschenDirekt,  // delete
            StandardLieferterminOderLoeschenDirekt,  // standard delivery date or delete
            // names of the batch manager (AbfVerfuegbarkeitChargenManagerManager): an error, a delivery date
            Fehlermeldung = LoeschenNachAbfrage,
            Liefertermin = StandardLieferterminOderLoeschenDirekt,
            // names of the RealTimeData (128): no check, only a warning; the modes of USER_PruefeVerfuegbarkeitPosEingabe
            Keine = KeinePruefung,
            NurWarnung = Hinweismeldung,
            PruefeVerfuegbarkeit = Hinweismeldung,
            KeineVerfuegbarkeitNachliefertermin = LoeschenNachAbfrage,
            KeineVerfuegbarkeitAufKompletteAnzahlAbgerundetNachliefertermin = LoeschenDirekt,
            KeineVerfuegbarkeitNachlieferterminJahrweit = StandardLieferterminOderLoeschenDirekt,
            KeineVerfuegbarkeitAufKompletteAnzahlAbgerundetNachlieferterminJahrweit = 5,
        }

        /// <summary>
        /// Enum ReduceSicherheitsbestand
        /// </summary>
        public enum ReduceSicherheitsbestand : short
        {
            /// <summary>
            /// Short-backed; None is zero and therefore the default.
            /// </summary>
            None,
            Reduce,
            ReduceWhenSmallerThanLagerbestand,
        }
    }
}
