// Stand-in for the Renlarex host: the company settings that hold for every user (Renlarex.Core.Tools.MandantProperties,
// PropertyManager.PropertiesAllUsers), by name, read by their property id like PropertyManager.GetValue (KHKMandanten;
// ids 59001.. numbered by the stand-in; a missing row gives the default).
using System;

namespace Renlarex.Core.Tools
{
    public class MandantProperties
    {
        private readonly PropertyManager _manager;

        public MandantProperties(PropertyManager manager) { _manager = manager; }

        public const int IdAuftragsbearbeitungSequentielleSpeicherung = 59001;
        public const int IdLagerwirtschaftAuslagerungsmethode = 59002;
        public const int IdLagerwirtschaftEinlagerungsmethode = 59003;
        public const int IdLagerwirtschaftLagerbestandNegativ = 59004;
        public const int IdPpsArbeitsplatzrueckmeldungenGesamtrueckmeldung = 59005;
        public const int IdPpsFFRueckmeldungenGesamtrueckmeldung = 59006;
        public const int IdPpsFaGemeinkostenZuschlagsArt = 59007;
        public const int IdPpsGesamtfertigMeldungBuchungsArt = 59008;
        public const int IdPpsLagerplatzUebernahme = 59009;
        public const int IdPpsMaterialentnahmeBuchen = 59010;
        public const int IdPpsMaterialrueckmeldungenGesamtrueckmeldung = 59011;
        public const int IdPpsRueckmeldungenTeilezugang = 59012;
        public const int IdPpsRueckmeldungenUnterbaugruppen = 59013;
        public const int IdPpsSeriennummerncheckDuplicate = 59014;
        public const int IdPpsSeriennummernvergabe = 59015;
        public const int IdPpsTeilfertigmeldungKostenberechnungsArt = 59016;
        public const int IdPpsRueckmeldungenRuestzeiten = 59017;
        // old (-1) or new document capture (058, 101)
        public const int IdBelegerfassungAltNeu = 59023;

        /// <summary>The company's name (property 1, as the host runner writes it).</summary>
        public string MandantBezeichnung => ConversionHelper.ToString(_manager.GetValue(1));
        public short AuftragsbearbeitungSequentielleSpeicherung { get => Get(IdAuftragsbearbeitungSequentielleSpeicherung, 0); set => _set[IdAuftragsbearbeitungSequentielleSpeicherung] = value; }
        public short LagerwirtschaftAuslagerungsmethode { get => Get(IdLagerwirtschaftAuslagerungsmethode, 10); set => _set[IdLagerwirtschaftAuslagerungsmethode] = value; }
        public short LagerwirtschaftEinlagerungsmethode { get => Get(IdLagerwirtschaftEinlagerungsmethode, 10); set => _set[IdLagerwirtschaftEinlagerungsmethode] = value; }
        public short LagerwirtschaftLagerbestandNegativ { get => Get(IdLagerwirtschaftLagerbestandNegativ, 0); set => _set[IdLagerwirtschaftLagerbestandNegativ] = value; }
        public short PpsArbeitsplatzrueckmeldungenGesamtrueckmeldung { get => Get(IdPpsArbeitsplatzrueckmeldungenGesamtrueckmeldung, 0); set => _set[IdPpsArbeitsplatzrueckmeldungenGesamtrueckmeldung] = value; }
        public short PpsFFRueckmeldungenGesamtrueckmeldung { get => Get(IdPpsFFRueckmeldungenGesamtrueckmeldung, 0); set => _set[IdPpsFFRueckmeldungenGesamtrueckmeldung] = value; }
        public short PpsFaGemeinkostenZuschlagsArt { get => Get(IdPpsFaGemeinkostenZuschlagsArt, 0); set => _set[IdPpsFaGemeinkostenZuschlagsArt] = value; }
        public short GetLagerwirtschaftLagerbestandNegativ(short defaultValue) => Get(IdLagerwirtschaftLagerbestandNegativ, defaultValue);
        public short GetPpsFaGemeinkostenZuschlagsArt() => Get(IdPpsFaGemeinkostenZuschlagsArt, 0);
        public short GetPpsFaGemeinkostenZuschlagsArt(short defaultValue) => Get(IdPpsFaGemeinkostenZuschlagsArt, defaultValue);
        public short PpsGesamtfertigMeldungBuchungsArt { get => Get(IdPpsGesamtfertigMeldungBuchungsArt, 0); set => _set[IdPpsGesamtfertigMeldungBuchungsArt] = value; }
        public short PpsLagerplatzUebernahme(short defaultValue) => Get(IdPpsLagerplatzUebernahme, defaultValue);
        public short PpsMaterialentnahmeBuchen { get => Get(IdPpsMaterialentnahmeBuchen, 0); set => _set[IdPpsMaterialentnahmeBuchen] = value; }
        public short PpsMaterialrueckmeldungenGesamtrueckmeldung { get => Get(IdPpsMaterialrueckmeldungenGesamtrueckmeldung, 0); set => _set[IdPpsMaterialrueckmeldungenGesamtrueckmeldung] = value; }
        public short PpsRueckmeldungenTeilezugang { get => Get(IdPpsRueckmeldungenTeilezugang, 0); set => _set[IdPpsRueckmeldungenTeilezugang] = value; }
        public short PpsRueckmeldungenUnterbaugruppen { get => Get(IdPpsRueckmeldungenUnterbaugruppen, 0); set => _set[IdPpsRueckmeldungenUnterbaugruppen] = value; }
        public short PpsSeriennummerncheckDuplicate { get => Get(IdPpsSeriennummerncheckDuplicate, 0); set => _set[IdPpsSeriennummerncheckDuplicate] = value; }
        public short PpsSeriennummernvergabe { get => Get(IdPpsSeriennummernvergabe, 0); set => _set[IdPpsSeriennummernvergabe] = value; }
        public short PpsTeilfertigmeldungKostenberechnungsArt { get => Get(IdPpsTeilfertigmeldungKostenberechnungsArt, 0); set => _set[IdPpsTeilfertigmeldungKostenberechnungsArt] = value; }
        public short GetPpsTeilfertigmeldungKostenberechnungsArt() => Get(IdPpsTeilfertigmeldungKostenberechnungsArt, 0);
        public short GetPpsTeilfertigmeldungKostenberechnungsArt(short defaultValue) => Get(IdPpsTeilfertigmeldungKostenberechnungsArt, defaultValue);
        public short GetPpsRueckmeldungenRuestzeiten(short defaultValue) => Get(IdPpsRueckmeldungenRuestzeiten, defaultValue);
        public short BelegerfassungAltNeu { get => Get(IdBelegerfassungAltNeu, 0); set => _set[IdBelegerfassungAltNeu] = value; }
        // separator of order numbers (121: 1 "/", 2 " ", 3 none, else "-"); a stand-in id of ours
        public const int IdAuftragsbearbeitungTrennzeichen = 59024;
        public short AuftragsbearbeitungTrennzeichen { get => Get(IdAuftragsbearbeitungTrennzeichen, 0); set => _set[IdAuftragsbearbeitungTrennzeichen] = value; }

        /// <summary>Hand-over of invoices to accounting (property 1010).</summary>
        public short SchnittstelleRechnungswesenRechnungsuebergabe => _manager.GetShortValue(1010);

        /// <summary>Header/footer texts in process handling (property 40040).</summary>
        public short VorgangsbearbeitungKopfFusstexte => _manager.GetShortValue(40040);

        public bool GetBoolean(int id, bool defaultValue)
        {
            var v = _manager.GetValue(id);
            return v == null ? defaultValue : ConversionHelper.ToBoolean(v);
        }

        public const int IdPpsPelriroJournal = 59018;
        public const int IdPpsKostenberechnungsBasis = 59019;
        public short GetPpsPelriroJournal(short defaultValue) => Get(IdPpsPelriroJournal, defaultValue);
        public short PpsKostenberechnungsBasis { get => Get(IdPpsKostenberechnungsBasis, 0); set => _set[IdPpsKostenberechnungsBasis] = value; }

        public bool GetBoolean(int id) => GetBoolean(id, false);

        public const int IdSprache = 59020;
        /// <summary>The company's language (property 59020); without a row, "D".</summary>
        public string Sprache => ConversionHelper.ToString(_manager.GetValue(IdSprache) ?? "D");
        public const int IdBenutzernameBuchungenWarenwirtschaft = 59021;
        public const int IdLaenderkennzeichen = 59022;
        /// <summary>The company's country code (property 59022); without a row, "D".</summary>
        public string Laenderkennzeichen => ConversionHelper.ToString(_manager.GetValue(IdLaenderkennzeichen) ?? "D");
        /// <summary>The user name under which merchandise postings are booked (default: the session's user).</summary>
        public string BenutzernameBuchungenWarenwirtschaft => _manager.GetValue(IdBenutzernameBuchungenWarenwirtschaft)?.ToString() ?? "sa";

        public short GetInt16(int id) => Get(id, 0);

        public string GetString(int id) => ConversionHelper.ToString(_manager.GetValue(id));

        public int GetInt32(int id)
        {
            var v = _manager.GetValue(id);
            return v == null ? 0 : ConversionHelper.ToInt32(v);
        }

        /// <summary>The value, or <paramref name="defaultValue"/> without a row (151).</summary>
        public int GetInt32(int id, int defaultValue)
        {
            var v = _manager.GetValue(id);
            return v == null ? defaultValue : ConversionHelper.ToInt32(v);
        }

        public string GetString(int id, string defaultValue)
        {
            var v = _manager.GetValue(id);
            return v == null ? defaultValue : ConversionHelper.ToString(v);
        }

        // values set in this session win over the stored ones
        private readonly System.Collections.Generic.Dictionary<int, short> _set = new System.Collections.Generic.Dictionary<int, short>();

        private short Get(int id, short defaultValue)
        {
            if (_set.TryGetValue(id, out var s)) return s;
            var v = _manager.GetValue(id);
            return v == null ? defaultValue : ConversionHelper.ToInt16(v);
        }
    }
}
