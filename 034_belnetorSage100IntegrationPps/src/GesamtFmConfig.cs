/*
 * Holds the settings for a total completion feedback of a production order. The constructor copies
 * the client's all-users PPS properties into the properties and turns flags stored as -1 into
 * true. Two extension parameters can then override the booking mode, the material withdrawal mode
 * and the receipt mode. InitDatumGesamtfertigmeldung can later replace the default date of now
 * with the date of an existing feedback for the order. Properties such as FaBeleg, IstMenge,
 * Lagerplaetze and Mitarbeiternummer are not set here and are left for the caller.
 */
namespace belnetor.Sage100.Integration.Pps
{
	using Logging;
	using Renlarex.Core.Tools;
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
	using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
	using Renlarex.OfficeLine.Wawi.LagerEngine;
	using System;
	using System.Data;
	using RueckmeldungEngine = Renlarex.OfficeLine.Pps.RueckmeldungEngine;

	public partial class GesamtFmConfig
	{
		public RueckmeldungEngine.Rueckmeldung.MaterialEntnahmeArten MaterialEntnahmeArt { get; set; }
		public RueckmeldungEngine.Rueckmeldung.MaterialZugangArten MaterialZugangArt { get; set; }
		public RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten MaterialZeitBuchungsArt { get; set; }
		public bool IgnoreKennzeichenRetrogradBuchenMaterial { get; set; }
		public bool AutomatischBuchenFertigmeldung { get; set; }
		public bool AutomatischBuchenMaterial { get; set; }
		public bool AutomatischBuchenFremdfertigung { get; set; }
		public bool AutomatischBuchenArbeitsgang { get; set; }
		public bool MitFertigungsauftragBeenden { get; set; }
		public short PpsRueckmeldungenUnterbaugruppen { get; set; }
		public short MandantenJahr { get; set; }
		public string Mitarbeiternummer { get; set; }
		public DateTime DatumGesamtfertigmeldung { get; set; }
		public Beleg FaBeleg { get; set; }
		public decimal IstMenge { get; set; }
		public LagerPositionCollection Lagerplaetze { get; set; }
		public bool MitRuestzeitenBuchen { get; set; }
		public bool MitUnterbaugruppenFertigmelden { get; set; }

		public GesamtFmConfig(Mandant man)
		{
			MaterialEntnahmeArt = (RueckmeldungEngine.Rueckmeldung.MaterialEntnahmeArten)man.PropertyManager.PropertiesAllUsers.PpsMaterialentnahmeBuchen;
			MaterialZugangArt = (RueckmeldungEngine.Rueckmeldung.MaterialZugangArten)man.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenTeilezugang;
			MaterialZeitBuchungsArt = (RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten)man.PropertyManager.PropertiesAllUsers.PpsGesamtfertigMeldungBuchungsArt;
			// Only -1 counts as on, so any other stored value, including 1, becomes false.
			AutomatischBuchenMaterial = man.PropertyManager.PropertiesAllUsers.PpsMaterialrueckmeldungenGesamtrueckmeldung == -1 ? true : false;
			AutomatischBuchenArbeitsgang = man.PropertyManager.PropertiesAllUsers.PpsArbeitsplatzrueckmeldungenGesamtrueckmeldung == -1 ? true : false;
			AutomatischBuchenFremdfertigung = man.PropertyManager.PropertiesAllUsers.PpsFFRueckmeldungenGesamtrueckmeldung == -1 ? true : false;
			// Completion booking is always switched on here, whatever the properties say.
			AutomatischBuchenFertigmeldung = true;
			PpsRueckmeldungenUnterbaugruppen = (short)man.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenUnterbaugruppen;
			MitRuestzeitenBuchen = man.PropertyManager.PropertiesAllUsers.GetPpsRueckmeldungenRuestzeiten(-1) == -1 ? true : false;
			MandantenJahr = DateFunctions.ManJahr;
			DatumGesamtfertigmeldung = DateTime.Now;

			//abaPPS-Einstellungen berücksichtigen:
			//Gesamtfermeldungsbuchung:
			int prop = man.PropertyManager.GetValue(twpParameterType.abaPpsGesamtFmBucht).ToInt32();
			// A value of 0 or below keeps the standard setting. 1 selects booking both material
			// and time, and any larger value selects time only; either override also forces manual
			// material withdrawal.
			if (prop > 0)
			{
				TraceLog.LogVerbose("Einstellung für 'Gesamtfertigmeldung bucht' durch belnetor PPS Erweiterungen überschrieben.");
				MaterialZeitBuchungsArt = (prop == 1) ? RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten.Beides : RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten.NurZeit;
				//beide buchen geht nur bei manueller Entnahme(vom Belnetor-System überschrieben):
				MaterialEntnahmeArt = RueckmeldungEngine.Rueckmeldung.MaterialEntnahmeArten.Manuell;
			}

			//Rückmeldetreue
			prop = man.PropertyManager.GetValue(twpParameterType.abaPPSZugangBucht).ToInt32();
			// Only values above 1 override, and the raw number is cast directly to
			// MaterialZugangArten, so 0 and 1 keep the property value.
			if (prop > 1)
			{
				MaterialZugangArt = (RueckmeldungEngine.Rueckmeldung.MaterialZugangArten)prop;
				TraceLog.LogVerbose("Einstellung für 'Zugang Fertig-/Halbfertigteile buchen' durch belnetor PPS Erweiterungen überschrieben.");
			}
		}

		/// <summary>
		/// The date stays unchanged for an id of zero or below or for a parameter value of 1 or
		/// below. Value 2 takes the date of the order's type-6 feedback and higher values take the
		/// type-2 feedback; an invalid date from that lookup falls back to now.
		/// </summary>
		internal void InitDatumGesamtfertigmeldung(Mandant man, int belId)
		{
			if (belId <= 0)
				return;

			int prop = ConversionHelper.ToInt32(man.PropertyManager.GetValue(250207811));
			if (prop <= 1)
				return;

			TraceLog.LogVerbose("Einstellung für 'Datum für Gesamtfertigmeldung' durch belnetor PPS Erweiterungen überschrieben.");

			DateTime datum = RueckmeldungProvider.GetRueckmeldungDatum(man, belId, prop == 2 ? (short)6 : (short)2);
			if (!DateTimeHelper.IsValidDate(datum))
				datum = DateTime.Now;

			DatumGesamtfertigmeldung = datum;
		}
	}
}
