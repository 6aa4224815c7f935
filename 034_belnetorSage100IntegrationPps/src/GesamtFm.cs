using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace belnetor.Sage100.Integration.Pps
{
    /// <summary>
    /// Gesamtfertigmeldung eines Fertigungsbelegs
    /// </summary>
    public class GesamtFm
    {
        #region Ctor

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="man">Aktueller Mandant</param>
        public GesamtFm(Mandant man)
        {
            Mandant = man;
            // Config is always created here, so the null checks on Config further down only matter
            // if the public setter later replaces it with null.
            Config = new GesamtFmConfig(Mandant);
        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="man">Aktueller Mandant</param>
        /// <param name="mitFertigungsauftragBeenden"></param>
        public GesamtFm(Mandant man, bool mitFertigungsauftragBeenden)
            : this(man)
        {
            if (Config != null)
            {
                Config.MitFertigungsauftragBeenden = mitFertigungsauftragBeenden;
            }
        }

        #endregion


        #region Properties

        public GesamtFmConfig Config { get; set; }

        /// <summary>
        /// Reads false and ignores writes while Config is null. Otherwise it is the same flag as
        /// Config.MitFertigungsauftragBeenden, which Execute and IsRetrogradMaterial read.
        /// </summary>
        public bool MitFertigungsauftragBeenden
        {
            get
            {
                return Config != null && Config.MitFertigungsauftragBeenden;
            }

            set
            {
                if (Config != null)
                    Config.MitFertigungsauftragBeenden = value;
            }
        }

        /// <summary>
        /// Mitarbeiternummer für Materialeinträge, falls leer => FA-Eigentümer
        /// </summary>
        public string Mitarbeiternummer { get; set; }

        /// <summary>
        /// Mitarbeiternummer für Arbeitsgang-Einträge, falls leer => Eigentümer des zeitlich letzten Arbeitsgangs
        /// </summary>
        public string MitarbeiternummerArbeitsgang { get; set; }
        
        /// <summary>
        /// Fertigungsauftrag
        /// </summary>
        public Beleg FaBeleg { get; set; }

        /// <summary>
        /// Fertigungsmenge
        /// </summary>
        public decimal IstMenge { get; set; }

        /// <summary>
        /// Wieviel ist der Beleg noch von Retrogradbuchungen abzuziehen
        /// Diese Menge wird nur zur reportingeintragsmenge der Fertigmeldung mit de Parameter FMRetrograd = true addiert
        /// </summary>
        public decimal IstMengeRetrograd { get; private set; }

        /// <summary>
        /// Fertigungsmengen der gelagerten Lose
        /// </summary>
        public LagerPositionCollection Lagerplaetze { get; set; }

        /// <summary>
        /// Auch für alle Unterbaugruppen und alle deren Unterbaugruppen Fertigmelden 
        /// Achtung - nur verwenden wenn der ELBELOR Parameter abaUnterbaugruppenFertigmelden = 0 im Script abaParameter gesetzt ist.
        /// Sonst kommt es zu Dopplungen.
        /// </summary>
        public bool MitUnterbaugruppenFertigmelden { get; set; }

        /// <summary>
        /// Fehlerdaten
        /// </summary>
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        /// <summary>
        /// GARRITIX-Parameter
        /// </summary>
        public ParameterBag GarritixProperties { get; } = new ParameterBag();

        /// <summary>
        /// Liste mit Rückmeldungen, die von Ressourcen einer geplanten Ausschussmeldung nicht berücksichtigt werden dürfen
        /// </summary>
        public List<int> RueckmeldungIdsIgnore { get; internal set; } = new List<int>();

        /// <summary>
        /// Aktueller Mandant
        /// </summary>
        public Mandant Mandant { get; }

        /// <summary>
        /// Rückmeldungssätze
        /// </summary>
        public List<Rueckmeldung> Rueckmeldungen { get; internal set; } = new List<Rueckmeldung>();

        /// <summary>
        /// Zero means no batch yet. Prepare then draws one number and keeps it, so calling Prepare
        /// again on the same instance reuses that number.
        /// </summary>
        public int BatchId { get; set; }

        #endregion


        #region Public Methods

        /// <summary>
        /// Gesamtfertigmeldung per Fertigungsauftrag vorbereiten.
        /// Rückmeldungssätze werden erzeugt.
        /// </summary>
        /// <param name="faBeleg"></param>
        /// <param name="mengeLager"></param>
        public void Prepare(Beleg faBeleg, decimal mengeLager)
        {
            Prepare(faBeleg, mengeLager, faBeleg?.ArtikelItem(Mandant), faBeleg?.ArtikelVariant(Mandant));
        }

        /// <summary>
        /// Gesamtfertigmeldung per Fertigungsauftrag vorbereiten.
        /// Rückmeldungssätze werden erzeugt.
        /// </summary>
        /// <param name="faBeleg"></param>
        /// <param name="mengeLager"></param>
        /// <param name="artikel"></param>
        /// <param name="variant"></param>
        public void Prepare(Beleg faBeleg, decimal mengeLager, ArtikelItem artikel, ArtikelVariantItem variant)
        {
            // Ended orders and orders whose Fertigungsart is not "EF" produce no records and leave
            // the earlier state of this instance untouched.
            if (faBeleg == null) return;
            if (faBeleg.IstBeendet || faBeleg.Fertigungsart != "EF") return;

            // A quantity of 0 means the quantity is derived: the order's IstMenge minus
            // USER_IstMengeGesamtFM, e.g. 100 - 60 = 40. Without that field, 0 stays 0 and Prepare
            // stops below.
            if (mengeLager == 0 && faBeleg.UserDefinedFields.Contains("USER_IstMengeGesamtFM"))
                mengeLager = faBeleg.IstMenge - faBeleg.UserDefinedFields["USER_IstMengeGesamtFM"].Value.ToDecimal();

            // A fresh list is needed because Clone() copies the list reference. Without it, a
            // sub-assembly clone would append into the parent's list.
            Rueckmeldungen = new List<Rueckmeldung>();
            FaBeleg = faBeleg;
            IstMenge = mengeLager;
            // Nothing to report, so Rueckmeldungen stays empty and Execute saves nothing.
            if (IstMenge == 0) return;

            Config?.InitDatumGesamtfertigmeldung(Mandant, FaBeleg.BelegHandle);

            // Menge an Materialrückmeldungen dieses Fertigungsauftrags ermitteln und im Rückmeldungssatz
            // vermerken
            IstMengeRetrograd = RueckmeldungProvider.GetGemeldeteMenge(Mandant, FaBeleg.BelegHandle, 0,
                (short)6, (RmErfassungsTyp)2, RueckmeldungIdsIgnore.ToArray()) ?? 0;

            // Rückmeldungssätze erzeugen
            if (MitUnterbaugruppenFertigmelden)
            {
                // Hole alle aktiven Unterbaugruppen
                foreach (var unterbaugruppe in faBeleg.Belege.Where(b => !b.IstBeendet && b.IstAktiv))
                {
                    // The clone is shallow, so Config, Errors, GarritixProperties and
                    // RueckmeldungIdsIgnore are shared with this instance.
                    // MitUnterbaugruppenFertigmelden is copied too, so the clone also descends
                    // into its own sub-assemblies.
                    var gesamtFm = Clone();
                    gesamtFm.Rueckmeldungen = new List<Rueckmeldung>();
                    // A quantity of 0 here still lets the clone derive one from its own
                    // USER_IstMengeGesamtFM.
                    var mengeUnterbaugruppe = GetMengeUnterbaugruppe(FaBeleg, unterbaugruppe, IstMenge);
                    gesamtFm.Prepare(unterbaugruppe, mengeUnterbaugruppe, unterbaugruppe?.ArtikelItem(Mandant),
                        unterbaugruppe?.ArtikelVariant(Mandant));
                    // Sub-assembly records enter the list first, ahead of this order's position
                    // records and its finished-goods record.
                    Rueckmeldungen.AddRange(gesamtFm.Rueckmeldungen);
                }
            }

            string standort = faBeleg.UserDefinedFields.Contains("USER_Standort") ? ConversionHelper.ToString(faBeleg.UserDefinedFields["USER_Standort"].Value) : "";
            // Hole vorher den Buchenmodus vom Belegkopf, damit nur eine Datenbankabfrage pro Belegkopf benötigt wird und nicht bei jeder Artikelabfrage.
            var standortBuchenModus = GesamtFmRetrograd.GetBuchenModus(Mandant, faBeleg);

            // Positionssätze durchgehen und eventuelle Rückmeldenummern ergänzen
            foreach (var belegPos in faBeleg.Positionen)
            {
                // Übernehme keine Inaktiven Positionen
                // Keine IT Artikel
                if (!belegPos.IstAktiv || belegPos.Materialteileart.ToLower() == "IT".ToLower())
                {
                    continue;
                }

                // Umrechnungsfaktor für Positionen im Fertigungsauftrag wird in Version 2020 nicht mehr berechnet.
                // Deswegen wird der Umrechnungsfaktor auf 1 gesetzt, da sonst die Artikelmenge (z.B. für frei definierbare Materialteile) falsch angezeigt wird.
                if (belegPos.Umrechnungsfaktor == 0)
                    belegPos.Umrechnungsfaktor = 1;

                // Config is dereferenced here without a null check. Prepare therefore needs a
                // Config as soon as a material or offcut position exists.
                if (belegPos.RessourceTyp == "MA")
                {
                    // Ist Retrogradbuchung bzw. ist der Artikel als nicht retrograd markiert, dann nicht fertigmelden, da von der Originalfertigmeldung bereits im richtigen Umfang abgezogen wurde
                    if(!Config.IgnoreKennzeichenRetrogradBuchenMaterial && !GesamtFmRetrograd.IsRetrogradMaterial(Mandant, this, belegPos, standort, standortBuchenModus))
                    {
                        continue;
                    }

                    var materialRueckmeldung = RueckmeldungProvider.CreateRueckmeldungMaterial(Mandant, belegPos, this);
                    if (materialRueckmeldung != null)
                        Rueckmeldungen.Add(materialRueckmeldung);
                }

                if (belegPos.RessourceTyp == "VS")
                {
                    // Ist Retrogradbuchung bzw. ist der Artikel als nicht retrograd markiert, dann nicht fertigmelden, da von der Originalfertigmeldung bereits im richtigen Umfang abgezogen wurde
                    if(!Config.IgnoreKennzeichenRetrogradBuchenMaterial && !GesamtFmRetrograd.IsRetrogradMaterial(Mandant, this, belegPos, standort, standortBuchenModus))
                    {
                        continue;
                    }

                    var verschnittRueckmeldung = RueckmeldungProvider.CreateRueckmeldungVerschnitt(Mandant, belegPos, this);
                    if (verschnittRueckmeldung != null)
                        Rueckmeldungen.Add(verschnittRueckmeldung);
                }

                // Subcontracting and operation positions skip the retrograde check. A null or
                // empty result from the provider adds nothing.
                if (belegPos.RessourceTyp == "FF")
                {
                    var fremdfertigungRueckmeldung = RueckmeldungProvider.CreateRueckmeldungFremdfertigung(Mandant, belegPos, this);
                    if (fremdfertigungRueckmeldung != null)
                        Rueckmeldungen.Add(fremdfertigungRueckmeldung);
                }

                if (belegPos.RessourceTyp == "AG")
                {
                    var rueMz = RueckmeldungProvider.CreateRueckmeldungenArbeitsgang(Mandant, belegPos, this);

                    if (rueMz?.Count > 0)
                        Rueckmeldungen.AddRange(rueMz);
                }
            }

            // Artikeldater holen fürs Erste und erstellen den Rückmeldesatz für die Fertigmeldung.
            var artikelItem = artikel ?? faBeleg.ArtikelItem(Mandant);
            var variantenItem = variant ?? faBeleg.ArtikelVariant(Mandant);
            var fertigmeldung = RueckmeldungProvider.CreateRueckmeldungFertigmeldung(Mandant, this, artikelItem, variantenItem);
            if (fertigmeldung != null)
                Rueckmeldungen.Add(fertigmeldung);

            // This runs after the sub-assembly clones, so each clone may draw its own number. The
            // loop below then overwrites theirs with this instance's BatchId.
            if (BatchId == 0)
                BatchId = GenericDeviceDapper.GetAbaTan(Mandant.MainDevice, Mandant.Id, null, "abaGesamtRmBatchId", 1);

            // This applies to every collected record, including those from sub-assemblies, so one
            // overall completion shares one BatchId and one capture type.
            Rueckmeldungen.ForEach(r =>
            {
                r.SetErfassungsTyp(Mandant, RmErfassungsTyp.Retrograd);
                r.SetBatchId(Mandant, BatchId);
            });

            TraceLog.LogVerbose($"Methode '{MethodBase.GetCurrentMethod().Name}': Gesamtfertigmeldung mit {Rueckmeldungen.Count} Rückmeldungen erstellt.");
        }

        /// <summary>
        /// Gesamtfertigmeldung per Fertigungsauftrag ausführen.
        /// Rückmeldungssätze wurden zuvor mittels Prepare erzeugt.
        /// </summary>
        public void Execute()
        {
            // Must follow Prepare, because it saves whatever Rueckmeldungen currently holds.
            TraceLog.LogVerbose($"Methode '{MethodBase.GetCurrentMethod().Name}' gestartet: Gesamtfertigmeldung mit {Rueckmeldungen.Count} Rückmeldungen...");

            // Rückmeldungssätze schreiben
            RueckmeldungProvider.SaveRueckmeldungen(Mandant, Rueckmeldungen);
            // Records are saved before the close decision. They stay saved even when the order is
            // left open because closing is not requested or a record carries errors.
            FertigungsAuftragProvider.RefreshIstInGesamtFM(Mandant, FaBeleg);

            // A failed close is reported only by copying FaBeleg.Errors into Errors.
            TraceLog.LogVerbose($"Methode '{MethodBase.GetCurrentMethod().Name}' beendet.");

            //Kenner prüfen, ob der FA beendet werden soll
            if (!Config.MitFertigungsauftragBeenden || Rueckmeldungen.Any(r => r.Errors.Any()))
                return;

            // Beleg beenden
            if (!FaBeleg.BelegBeenden(FaBeleg.BelegHandle, Mandant, MitUnterbaugruppenFertigmelden))
                FaBeleg.Errors.CopyTo(Errors);
        }

        /// <summary>
        /// Clone erzeugen
        /// </summary>
        /// <returns></returns>
        public GesamtFm Clone()
        {
            // Shallow copy: reference-type members stay shared with the original until they are
            // reassigned.
            return (GesamtFm)MemberwiseClone();
        }

        #endregion


        #region Private Methods

        /// <summary>
        /// &amp;&amp; binds tighter than ||. ElbelorParameter always computes a quantity, and
        /// VariableMenge does so only while the sub-assembly is not fully reported. Any other
        /// setting returns 0.
        /// </summary>
        private decimal GetMengeUnterbaugruppe(Beleg parentBeleg, Beleg childBeleg, decimal istMenge)
        {
            if (
                Config.PpsRueckmeldungenUnterbaugruppen == GesamtFmConfig.PpsUnterbaugruppenFertigmeldung.ElbelorParameter ||
                Config.PpsRueckmeldungenUnterbaugruppen == GesamtFmConfig.PpsUnterbaugruppenFertigmeldung.VariableMenge &&
                childBeleg.IstMenge < childBeleg.Fertigungsmenge)
            {
                // Returns 0 before dividing when the reported quantity or the sub-assembly's
                // Fertigungsmenge is zero.
                if (istMenge == 0 || childBeleg.Fertigungsmenge == 0) return 0;

                // Scales by the parent's share, e.g. child Fertigungsmenge 20 × reported 5 /
                // parent Fertigungsmenge 10 = 10.
                var menge = childBeleg.Fertigungsmenge * istMenge / parentBeleg.Fertigungsmenge;

                // Wenn die Ermittlung der Unterbaugruppenmenge über die Hauptmenge erfolgt, ist eventuelle Ausschussmenge zu berücksichtigen.
                if (Config.MaterialZeitBuchungsArt == GesamtRueckmeldung.MaterialZeitBuchungsArten.Hauptmenge)
                    menge = childBeleg.Fertigungsmenge - childBeleg.IstMenge;

                // Hauptmenge mode replaces the proportional value with the open quantity, e.g. 20
                // - 8 = 12. A negative result becomes 0.
                return menge <= 0 ? 0 : menge;
            }

            return 0;
        }
        #endregion
    }
}
