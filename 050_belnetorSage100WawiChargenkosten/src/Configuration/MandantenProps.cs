/*
 * Defines the numeric ids of the Mandant properties that hold the batch-cost settings. The enum
 * values are cast to int and passed to the Mandant's PropertyManager. The shown configuration
 * readers use abaManPropChargen, while abaManPropChargenOld and abaManPropChargenNotUsed hold
 * other id sets in the 250203xxx and 250201xxx ranges. The trailing comments note what each id
 * stores: an int16 flag, a MAN_ID account or Buchungskreis reference, or a ChargenkostenEnum
 * value. Settings are matched by number alone, so changing a value points the code at a different
 * stored setting.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.Configuration
{
    /// <summary>
    /// Only a container for the nested enums, with no members of its own.
    /// </summary>
    public class MandantenProps
    {
        /// <summary>
        /// Private, so only code inside MandantenProps can name it. Its MAN_PROP_ members cover the
        /// same kinds of settings as abaManPropChargen, but with numbers from 250203809 upward,
        /// grouped into Sachkonto, VK, PPS and LAGER blocks.
        /// </summary>
        private enum abaManPropChargenOld
        {
            MAN_PROP_USE_CHARGEN_EINZELPREIS_VK = 250203809,                    // int16
            /// <summary>
            /// Unlike its int16 neighbours, this property holds a two-part string; the trailing
            /// comment lists the combinations it accepts.
            /// </summary>
            MAN_PROP_CHARGE_CHARGENPREISE_IN_PPS = 250203810, // string ("A;G" for all, "L;E" for none, "A;E" for Einzelpreis & "A;G" for Gesamtpreis)
            MAN_PROP_USE_CHARGEN_EINZELPREIS_OVERWRITE = 250203811,             // int16
            MAN_PROP_CHARGENPREIS_ANZAHL_EBENEN_KALK_OBEN = 250203826,          // int16
            MAN_PROP_CHARGENPREIS_BERECHNUNG_PREIS = 250203831,                 // ChargenCEPreisTyp
            MAN_PROP_CHARGENPREIS_SACHKONTO_Arbeitsplatz_Arbeitsplatz = 250203839,   // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Fremdfertigung = 250203840,         // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Kosten = 250203841,                 // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Material = 250203842,               // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Stillstand_Arbeitsplatz = 250203843,     // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Verschnitt = 250203844,             // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Werkzeug = 250203845,               // MAN_ID - Sachkonto

            /// <summary>
            /// A single Buchungskreis reference, kept apart from the per-area Sachkonto ids.
            /// </summary>
            MAN_PROP_CHARGENPREIS_BUCHUNGSKREIS = 250203846,                    // MAN_ID - Buchungskreis

            MAN_PROP_CHARGENPREIS_VK_Arbeitsplatz = 250203860,                  // int16
            MAN_PROP_CHARGENPREIS_VK_Fremdfertigung = 250203861,                // int16
            MAN_PROP_CHARGENPREIS_VK_Kosten = 250203862,                        // int16
            MAN_PROP_CHARGENPREIS_VK_Material = 250203863,                      // int16
            MAN_PROP_CHARGENPREIS_VK_Stillstand = 250203864,                    // int16
            MAN_PROP_CHARGENPREIS_VK_Verschnitt = 250203865,                    // int16
            MAN_PROP_CHARGENPREIS_VK_Werkzeug = 250203866,                      // int16

            MAN_PROP_CHARGENPREIS_PPS_Arbeitsplatz = 250203867,                 // int16
            MAN_PROP_CHARGENPREIS_PPS_Fremdfertigung = 250203868,               // int16
            MAN_PROP_CHARGENPREIS_PPS_Kosten = 250203869,                       // int16
            MAN_PROP_CHARGENPREIS_PPS_Material = 250203870,                     // int16
            MAN_PROP_CHARGENPREIS_PPS_Stillstand = 250203871,                   // int16
            MAN_PROP_CHARGENPREIS_PPS_Verschnitt = 250203872,                   // int16
            MAN_PROP_CHARGENPREIS_PPS_Werkzeug = 250203873,                     // int16

            /// <summary>
            /// Two flags whose names correspond to ChargenpreisInEinstandspreisLagerbuchung and
            /// ChargenpreisInEinzelpreisBestand in abaManPropChargen.
            /// </summary>
            MAN_PROP_CHARGENPREIS_CHARGENPREIS_IN_EINSTANDSPREIS = 250203874,         // int16
            MAN_PROP_CHARGENPREIS_CHARGENPREIS_IN_EINZELPREIS_BESTAND = 250203875,    // int16

            MAN_PROP_CHARGENPREIS_ANZAHL_EBENEN_KALK_UNTEN = 250203876,         // int16

            MAN_PROP_CHARGENPREIS_KALK_BEI_FM = 250203877,              // int16
            /// <summary>
            /// The Lohn variants of Arbeitsplatz and Stillstand come after the main blocks, so the
            /// ids of each group are not contiguous.
            /// </summary>
            MAN_PROP_CHARGENPREIS_SACHKONTO_Arbeitsplatz_Lohn = 250203878,       // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_SACHKONTO_Stillstand_Lohn = 250203879,        // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_VK_Arbeitsplatz_Lohn = 250203880,              // int16
            MAN_PROP_CHARGENPREIS_VK_Stillstand_Lohn = 250203881,               // int16
            MAN_PROP_CHARGENPREIS_PPS_Arbeitsplatz_Lohn = 250203882,            // int16
            MAN_PROP_CHARGENPREIS_PPS_Stillstand_Lohn = 250203883,              // int16

            MAN_PROP_CHARGENPREIS_SACHKONTO_MengeFertigmeldung = 250203884,     // MAN_ID - Sachkonto
            /// <summary>
            /// LAGER block with stock-side flags, numbered 250203885 to 250203893.
            /// </summary>
            MAN_PROP_CHARGENPREIS_LAGER_Arbeitsplatz = 250203885,               // int16
            MAN_PROP_CHARGENPREIS_LAGER_Arbeitsplatz_Lohn = 250203886,          // int16
            MAN_PROP_CHARGENPREIS_LAGER_Fremdfertigung = 250203887,             // int16
            MAN_PROP_CHARGENPREIS_LAGER_Kosten = 250203888,                     // int16
            MAN_PROP_CHARGENPREIS_LAGER_Material = 250203889,                   // int16
            MAN_PROP_CHARGENPREIS_LAGER_Stillstand = 250203890,                 // int16
            MAN_PROP_CHARGENPREIS_LAGER_Stillstand_Lohn = 250203891,            // int16
            MAN_PROP_CHARGENPREIS_LAGER_Verschnitt = 250203892,                 // int16
            MAN_PROP_CHARGENPREIS_LAGER_Werkzeug = 250203893,                   // int16
        }

        /// <summary>
        /// Public, unlike the old set, and numbered within the 250201xxx range of
        /// abaManPropChargen. None of its values (250201012 and 250201022 to 250201030) equals a
        /// value in abaManPropChargen.
        /// </summary>
        public enum abaManPropChargenNotUsed
        {
            MAN_PROP_CHARGENPREIS_SachkontoMengeFertigmeldung = 250201012,                      // MAN_ID - Sachkonto
            MAN_PROP_CHARGENPREIS_PPS_Arbeitsplatz = 250201022,                 // int16
            MAN_PROP_CHARGENPREIS_PPS_Arbeitsplatz_Lohn = 250201023,            // int16
            MAN_PROP_CHARGENPREIS_PPS_Fremdfertigung = 250201024,               // int16
            MAN_PROP_CHARGENPREIS_PPS_Kosten = 250201025,                       // int16
            MAN_PROP_CHARGENPREIS_PPS_Material = 250201026,                     // int16
            MAN_PROP_CHARGENPREIS_PPS_Stillstand = 250201027,                   // int16
            MAN_PROP_CHARGENPREIS_PPS_Stillstand_Lohn = 250201028,              // int16
            MAN_PROP_CHARGENPREIS_PPS_Verschnitt = 250201029,                   // int16
            MAN_PROP_CHARGENPREIS_PPS_Werkzeug = 250201030,                     // int16
        }

        public enum abaManPropChargen
        {
            /// <summary>
            /// KostenConfig reads this as int16 and casts it to ChargenBerechnungPreis.
            /// </summary>
            ChargenpreisBerechnungPreis = 250201000,                    // ChargenkostenEnum.ChargenBerechnungPreis
            /// <summary>
            /// Read both by BerechnungConfigData.GetBerechnungsMode and by KostenConfig for
            /// BerechnungModusVk.
            /// </summary>
            ChargenpreisVerkaufRoherloesBerechnung = 250201001, // ChargenkostenEnum.ChargenpreisBerechnungsmodus
            /// <summary>
            /// ChargenpreisPpsPreisBerechnung and UseChargenEinzelpreisOverwrite share the number
            /// 250201002. Both names therefore address the same stored property, and they compare
            /// equal as enum values.
            /// </summary>
            ChargenpreisPpsPreisBerechnung = 250201002,
            UseChargenEinzelpreisOverwrite = 250201002,
            /// <summary>
            /// Numbered 250201034, while its partner ChargenpreisAnzahlEbenenKalkUnten is
            /// 250201033; KostenConfig clamps both to at least 0.
            /// </summary>
            ChargenpreisAnzahlEbenenKalkOben = 250201034,                 // int16
            /// <summary>
            /// The Sachkonto ids for the cost areas occupy 250201004 to 250201010. The Lohn,
            /// MengeFertigmeldung and Zusatzkosten accounts sit at 250201036 to 250201038 and
            /// 250201052.
            /// </summary>
            ChargenpreisSachkontoKostenArbeitsplatz = 250201004,           // MAN_ID - Sachkonto
            ChargenpreisSachkontoFremdfertigung = 250201005,         // MAN_ID - Sachkonto
            ChargenpreisSachkontoKosten = 250201006,                       // MAN_ID - Sachkonto
            ChargenpreisSachkontoMaterial = 250201007,                           // MAN_ID - Sachkonto
            ChargenpreisSachkontoStillstandArbeitsplatz = 250201008,       // MAN_ID - Sachkonto
            ChargenpreisSachkontoVerschnitt = 250201009,                 // MAN_ID - Sachkonto
            ChargenpreisSachkontoWerkzeug = 250201010,                     // MAN_ID - Sachkonto
            ChargenpreisBuchungskreis = 250201011,                                 // MAN_ID - Buchungskreis
            /// <summary>
            /// Vk flags read by BerechnungConfigData.GetConfigForVerkauf. The members are not in
            /// numeric order (ChargenpreisVkStillstandLohn, 250201019, comes before 250201015),
            /// which does not matter because only the numbers are used.
            /// </summary>
            ChargenpreisVkArbeitsplatz = 250201013,                      // int16
            ChargenpreisVkArbeitsplatzLohn = 250201014,
            ChargenpreisVkStillstandLohn = 250201019,            // int16
            ChargenpreisVkFremdfertigung = 250201015,
            /// <summary>
            /// The only Vk member with a Prop prefix; GetConfigForVerkauf maps it to FactorKO.
            /// </summary>
            PropChargenpreisVkKosten = 250201016,
            ChargenpreisVkMaterial = 250201017,
            ChargenpreisVkStillstand = 250201018,
            ChargenpreisVkVerschnitt = 250201020,
            ChargenpreisVkWerkzeug = 250201021,
            /// <summary>
            /// Lies outside the 250201013 to 250201021 Vk block. It drives FactorZk and FactorMan
            /// for sales and, together with ChargenpreisLagerZusatzkosten, sets
            /// KostenConfig.ReadFaZusatzkosten.
            /// </summary>
            ChargenpreisVkZusatzkosten = 250201050,
            ChargenpreisInEinstandspreisLagerbuchung = 250201031,
            ChargenpreisInEinzelpreisBestand = 250201032,
            ChargenpreisAnzahlEbenenKalkUnten = 250201033,            // int16
            ChargenpreisKalkBeiFertigmeldung = 250201035,                 // int16
            ChargenpreisSachkontoArbeitsplatzLohn = 250201036,                // MAN_ID - Sachkonto
            ChargenpreisSachkontoStillstandLohn = 250201037,            // MAN_ID - Sachkonto
            ChargenpreisSachkontoMengeFertigmeldung = 250201038,            // MAN_ID - Sachkonto
            /// <summary>
            /// Stock flags from 250201039 to 250201047, read by GetConfigForLager; the Lager
            /// Zusatzkosten flag follows separately at 250201051.
            /// </summary>
            ChargenpreisLagerArbeitsplatz = 250201039,             // int16
            ChargenpreisLagerArbeitsplatzLohn = 250201040,              // int16
            ChargenpreisLagerFremdfertigung = 250201041,                // int16
            ChargenpreisLagerKosten = 250201042,                  // int16
            ChargenpreisLagerMaterial = 250201043,                    // int16
            ChargenpreisLagerStillstand = 250201044,              // int16
            ChargenpreisLagerStillstandLohn = 250201045,            // int16
            ChargenpreisLagerVerschnitt = 250201046,                // int16
            ChargenpreisLagerWerkzeug = 250201047,                    // int16
            /// <summary>
            /// KostenConfig converts this value with ToBoolean, so any value that converts to true
            /// turns the option on.
            /// </summary>
            LagerkorrekturenDurchZugangEntnahme = 250201048,        // int16
            /// <summary>
            /// Has no type note; KostenConfig reads it with ConversionHelper.ToString into
            /// DifferenzKostenLieferantPps.
            /// </summary>
            DifferenzkostenKostenRueckmeldungLieferant = 250201049,
            ChargenpreisLagerZusatzkosten = 250201051,
            ChargenpreisSachkontoZusatzkosten = 250201052,            // MAN_ID - Sachkonto
        }
    }
}
