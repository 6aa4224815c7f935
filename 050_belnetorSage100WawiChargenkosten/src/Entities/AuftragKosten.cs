/*
 * Calculates the costs of a production order from its feedback entries (RmKosten) and spreads them
 * over the produced pieces. Calculate starts CalculateIntern, which first recursively calculates
 * every sub-order attached to the entries, so that their totals and produced quantities are ready
 * when they are read. It then adds each entry's amounts into the cost fields of this item by
 * feedback type. If anything was produced, it writes per-piece costs onto each finished-goods
 * entry and computes the order's total through CalculateKosten. A shared list of order ids,
 * threaded through the recursion, ensures each order is calculated at most once per run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    /// <summary>
    /// Cost aggregate of one production order; the sums accumulate in the cost fields of the base
    /// class and are turned into per-piece values on the Fertigmeldung entries.
    /// </summary>
    public class AuftragKosten : KostenBaseItem
    {
        /// <summary>
        /// Backing store for RmKosten; it may stay null, which the property getter handles.
        /// </summary>
        private IList<RmKosten> _rmKosten;
        /// <summary>
        /// Id of the production order; it is the key recorded in the calculated list that prevents
        /// repeated or cyclic calculation.
        /// </summary>
        public int FaBelId { get; set; }
        public string Artikel { get; set; }
        public int AuspraegungId { get; set; }
        /// <summary>
        /// Sum of Menge over all Fertigmeldung entries, set during calculation; it is the divisor
        /// for every per-piece value and for EinzelPreis.
        /// </summary>
        public decimal TotalMengeProduced { get; set; }
        /// <summary>
        /// Cost per produced piece, derived on each read: for example, a KostenGesamt of 500 with
        /// 200 pieces gives 2.5. A null total counts as 0, and nothing produced yields 0 instead of
        /// a division by zero.
        /// </summary>
        public decimal EinzelPreis
        {
            get
            {
                if (TotalMengeProduced == 0) return decimal.Zero;
                else return (KostenGesamt ?? 0) / TotalMengeProduced;
            }

        }
        /// <summary>
        /// When no list is set, each read returns a fresh empty list that is not stored, so loops
        /// see no entries and Count is 0.
        /// </summary>
        public IList<RmKosten> RmKosten { get => _rmKosten ?? new List<RmKosten>(); set => _rmKosten = value; }
        /// <summary>
        /// Sum of the scaled ZusatzkostenBelege amounts with Erfassungsart 4100 on batch material
        /// entries; it is subtracted from the material cost before the per-piece split.
        /// </summary>
        public decimal? KostenMaterialZusatzkostenEinkauf { get; set; }
        /// <summary>
        /// Sum of the scaled ZusatzkostenBelege amounts with Erfassungsart 4000 on batch material
        /// entries.
        /// </summary>
        public decimal? KostenMaterialZusatzkostenVerkauf { get; set; }
        /// <summary>
        /// Clears the produced quantity and both Zusatzkosten sums after ResetKosten from the base
        /// class, so that a repeated run does not add onto the values of the previous run, since
        /// every sum below starts from its current value.
        /// </summary>
        private void ResetMengeUndKosten()
        {
            ResetKosten();
            TotalMengeProduced = decimal.Zero;
            KostenMaterialZusatzkostenEinkauf = null;
            KostenMaterialZusatzkostenVerkauf = null;
        }
        /// <summary>
        /// Returns how many orders were calculated by this call, including sub-orders, and 0 if
        /// this order was already in the list. The same list instance is passed down the whole
        /// recursion.
        /// </summary>
        private int CalculateIntern(Mandant man, List<int> calculated)
        {
            // The method info is only used to build the prefix of the log messages.
            var method = MethodBase.GetCurrentMethod();
            TraceLog.LogVerbose($"{method.DeclaringType?.Name}.{method.Name} gestartet. FA: {FaBelId}");

            try
            {
                var calcCount = 0;
                // A null list starts a new run; it is then shared with all recursive calls made
                // from here.
                if (calculated == null) calculated = new List<int>();

                // The id is added before recursing, so a sub-order tree that leads back to this
                // order returns 0 at that point instead of recursing endlessly.
                if (calculated.Contains(FaBelId)) return calcCount;
                calculated.Add(FaBelId);
                ResetMengeUndKosten();

                // Sub-orders are calculated first because the Material branch below reads their
                // totals and TotalMengeProduced.
                foreach (var rmKosten in RmKosten)
                {
                    foreach (var subKosten in rmKosten.SubAuftrage.Values)
                    {
                        calcCount += subKosten.CalculateIntern(man, calculated);
                    }
                }

                try
                {
                    TraceLog.LogVerbose($"{method.DeclaringType?.Name}.{method.Name}: FA: {FaBelId} mit {RmKosten.Count} RM-Kosten wird kalkuliert.");
                    // The produced quantity sums every Fertigmeldung entry, while Artikel and
                    // AuspraegungId come from the first such entry only; with no such entry,
                    // Artikel is null and AuspraegungId is 0.
                    TotalMengeProduced = RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).Sum(p => p.Menge);
                    Artikel = RmKosten.FirstOrDefault(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung)?.Artikelnummer;
                    AuspraegungId = RmKosten.FirstOrDefault(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung)?.AuspraegungId ?? 0;
                    // Each entry adds its amounts to the field for its type; a null field is
                    // treated as 0 before adding.
                    foreach (var rmKosten in RmKosten)
                    {
                        switch (rmKosten.RueckmeldungTyp)
                        {
                            case ChargenkostenEnum.RueckmeldungsTyp.Arbeitsplatz:
                                KostenArbeitsplatz = (KostenArbeitsplatz ?? 0) + rmKosten.IstApkostenBetriebGes;
                                KostenArbeitsplatzLohn = (KostenArbeitsplatzLohn ?? 0) + rmKosten.IstLokostenBetriebGes;
                                AnzahlStundenArbeitsplatz = (AnzahlStundenArbeitsplatz ?? 0) + rmKosten.AnzahlStunden;
                                break;
                            case ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung:
                                // Finished-goods entries carry no costs of their own; they only
                                // receive the per-piece values in the distribution step.
                                continue;
                            case ChargenkostenEnum.RueckmeldungsTyp.Fremdfertigung:
                                KostenFremdfertigung = (KostenFremdfertigung ?? 0) + rmKosten.IstGesamtpreis;
                                break;
                            case ChargenkostenEnum.RueckmeldungsTyp.Kosten:
                                KostenKosten = (KostenKosten ?? 0) + rmKosten.IstGesamtpreis;
                                break;
                            // Material is valued in three ways: a batch produced by a sub-order
                            // takes a share of that sub-order's costs, a batch without a sub-order
                            // uses Preis times Menge, and material without a batch uses
                            // IstGesamtpreis.
                            case ChargenkostenEnum.RueckmeldungsTyp.Material:
                                {
                                    if (!string.IsNullOrEmpty(rmKosten.Charge))
                                    {
                                        if (rmKosten.SubAuftrage.Any())
                                        {
                                            // Only the first sub-order of the entry is used as the
                                            // source of the batch costs.
                                            var subFa = rmKosten.SubAuftrage.Values.FirstOrDefault(); ;
                                            // A sub-order that produced nothing would cause a
                                            // division by zero; continue skips this whole entry
                                            // and moves on to the next one.
                                            if (subFa.TotalMengeProduced == 0) continue;
                                            if (subFa.KostenArbeitsplatz != null)
                                            {
                                                // Share of the sub-order cost equals its cost per
                                                // piece times the consumed quantity: for example,
                                                // 300 over 100 produced pieces with 20 consumed adds
                                                // 60. The same rule applies to each cost field
                                                // below.
                                                KostenArbeitsplatz = (KostenArbeitsplatz ?? 0) + ((subFa.KostenArbeitsplatz / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenArbeitsplatzLohn != null)
                                            {
                                                KostenArbeitsplatzLohn = (KostenArbeitsplatzLohn ?? 0) + ((subFa.KostenArbeitsplatzLohn / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenFremdfertigung != null)
                                            {
                                                KostenFremdfertigung = (KostenFremdfertigung ?? 0) + ((subFa.KostenFremdfertigung / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenKosten != null)
                                            {
                                                KostenKosten = (KostenKosten ?? 0) + ((subFa.KostenKosten / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenMaterial != null)
                                            {
                                                KostenMaterial = (KostenMaterial ?? 0) + ((subFa.KostenMaterial / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenStillstand != null)
                                            {
                                                KostenStillstand = (KostenStillstand ?? 0) + ((subFa.KostenStillstand / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenStillstandLohn != null)
                                            {
                                                KostenStillstandLohn = (KostenStillstandLohn ?? 0) + ((subFa.KostenStillstandLohn / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenVerschnitt != null)
                                            {
                                                KostenVerschnitt = (KostenVerschnitt ?? 0) + ((subFa.KostenVerschnitt / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if (subFa.KostenWerkzeug != null)
                                            {
                                                KostenWerkzeug = (KostenWerkzeug ?? 0) + ((subFa.KostenWerkzeug / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                            if ((subFa.Zusatzkosten ?? 0) != 0 || (decimal)(subFa.ZusatzkostenPro1 ?? 0) != 0)
                                            {
                                                if (subFa.ZusatzkostenPro1 == null)
                                                {
                                                    TraceLog.LogVerbose($"{method.DeclaringType?.Name}.{method.Name}: FA {FaBelId}: SubFA {subFa.FaBelId} 'Zusatzkosten Pro1' noch nicht berechnet! (ZusatzkostenPro1 Null)");
                                                    Zusatzkosten = (Zusatzkosten ?? 0) + (Zusatzkosten ?? 0) / subFa.TotalMengeProduced;
                                                    ZusatzkostenPro1 = (double?)Zusatzkosten;
                                                    ZusatzkostenGesamt = (Zusatzkosten ?? 0) + (Zusatzkosten ?? 0) / subFa.TotalMengeProduced * rmKosten.Menge;
                                                }
                                                else if (subFa.ZusatzkostenPro1 != 0)
                                                {
                                                    Zusatzkosten = (Zusatzkosten ?? 0) + (decimal)((subFa.ZusatzkostenPro1 ?? 0) * (double)rmKosten.Menge);
                                                    ZusatzkostenPro1 = (ZusatzkostenPro1 ?? 0) + (subFa.ZusatzkostenPro1 ?? 0);
                                                    ZusatzkostenGesamt = (ZusatzkostenGesamt ?? 0) + (decimal)((subFa.ZusatzkostenPro1 ?? 0) * (double)rmKosten.Menge);
                                                }

                                            }
                                            // Manual costs are only carried over when set and
                                            // nonzero, using the same per-piece-times-quantity
                                            // share.
                                            if (subFa.KostenManuell != null && subFa.KostenManuell.Value != decimal.Zero)
                                            {
                                                KostenManuell = (KostenManuell ?? 0) + ((subFa.KostenManuell / subFa.TotalMengeProduced) * rmKosten.Menge);
                                            }
                                        }
                                        else
                                        {
                                            // A batch without a sub-order is valued at unit price
                                            // times quantity; a null Preis adds nothing.
                                            if (rmKosten.Preis != null) KostenMaterial = (KostenMaterial ?? 0) + (rmKosten.Preis.Value * rmKosten.Menge);
                                            if ((rmKosten.ZusatzkostenPro1 ?? 0) != 0)
                                            {
                                                Zusatzkosten = (Zusatzkosten ?? 0) + (decimal)((rmKosten.ZusatzkostenPro1 ?? 0) * (double)rmKosten.Menge);
                                                ZusatzkostenPro1 = (ZusatzkostenPro1 ?? 0) + (rmKosten.ZusatzkostenPro1 ?? 0);
                                                ZusatzkostenGesamt = (ZusatzkostenGesamt ?? 0) + (decimal)((rmKosten.ZusatzkostenPro1 ?? 0) * (double)rmKosten.Menge);
                                                if (rmKosten.ZusatzkostenBelege.Any())
                                                {
                                                    // Each ZusatzkostenBelege amount is scaled from the
                                                    // batch quantity to the consumed quantity: with
                                                    // Menge 5, MengeCharge 10 and KostenBetragEwCharge
                                                    // 8, the factor is 0.5 and 4 is added. Entries with
                                                    // MengeCharge 0 are skipped, so that no division by
                                                    // zero occurs.
                                                    var zbWerteEZ = rmKosten.ZusatzkostenBelege.Where(c => c.Erfassungsart == 4100).ToList();
                                                    if (zbWerteEZ.Any())
                                                    {
                                                        zbWerteEZ.ForEach(p =>
                                                        {
                                                            if (p.MengeCharge != decimal.Zero)
                                                            {
                                                                var factor = decimal.One;
                                                                if (rmKosten.Menge != p.MengeCharge) factor = rmKosten.Menge / p.MengeCharge;
                                                                var x = p.KostenBetragEwCharge * factor;
                                                                KostenMaterialZusatzkostenEinkauf = (KostenMaterialZusatzkostenEinkauf ?? 0) + x;
                                                            }
                                                        });
                                                    }
                                                    // The same scaling is applied to entries with
                                                    // Erfassungsart 4000, which go into the Verkauf sum.
                                                    var zbWerteVK = rmKosten.ZusatzkostenBelege.Where(c => c.Erfassungsart == 4000).ToList();
                                                    if (zbWerteVK.Any())
                                                    {
                                                        zbWerteVK.ForEach(p =>
                                                        {
                                                            if (p.MengeCharge != decimal.Zero)
                                                            {
                                                                var factor = decimal.One;
                                                                if (rmKosten.Menge != p.MengeCharge) factor = rmKosten.Menge / p.MengeCharge;
                                                                var x = p.KostenBetragEwCharge * factor;
                                                                KostenMaterialZusatzkostenVerkauf = (KostenMaterialZusatzkostenVerkauf ?? 0) + x;
                                                            }
                                                        });
                                                    }
                                                }
                                            }

                                            // Manual cost per unit times the consumed quantity,
                                            // only when set and nonzero.
                                            if (rmKosten.KostenManuell != null && rmKosten.KostenManuell.Value != decimal.Zero)
                                            {
                                                KostenManuell = (KostenManuell ?? 0) + (rmKosten.KostenManuell.Value * rmKosten.Menge);
                                            }

                                        }
                                    }
                                    else
                                    {
                                        // Material without a batch adds its total price as booked.
                                        KostenMaterial = (KostenMaterial ?? 0) + rmKosten.IstGesamtpreis;
                                        if ((rmKosten.ZusatzkostenPro1 ?? 0) != 0)
                                        {
                                            if ((rmKosten.ZusatzkostenPro1 ?? 0) != 0)
                                            {
                                                Zusatzkosten = (Zusatzkosten ?? 0) + (decimal)((rmKosten.ZusatzkostenPro1 ?? 0) * (double)rmKosten.Menge);
                                                ZusatzkostenPro1 = (ZusatzkostenPro1 ?? 0) + (rmKosten.ZusatzkostenPro1 ?? 0);
                                                ZusatzkostenGesamt = (ZusatzkostenGesamt ?? 0) + (decimal)((rmKosten.ZusatzkostenPro1 ?? 0) * (double)rmKosten.Menge);
                                            }

                                            if (rmKosten.ZusatzkostenBelege.Any())
                                            {
                                                var zbWerteEZ = rmKosten.ZusatzkostenBelege.Where(c => c.Erfassungsart == 4100).ToList();
                                                if (zbWerteEZ.Any())
                                                {
                                                }
                                            }
                                        }
                                    }
                                    break;
                                }
                            // Downtime entries add machine cost, labour cost and hours, in the
                            // same way as workplace entries.
                            case ChargenkostenEnum.RueckmeldungsTyp.StillStand:
                                KostenStillstand = (KostenStillstand ?? 0) + rmKosten.IstApkostenBetriebGes;
                                KostenStillstandLohn = (KostenStillstandLohn ?? 0) + rmKosten.IstLokostenBetriebGes;
                                AnzahlStundenStillstand = (AnzahlStundenStillstand ?? 0) + rmKosten.AnzahlStunden;
                                break;
                            case ChargenkostenEnum.RueckmeldungsTyp.Verschnitt:
                                KostenVerschnitt = (KostenVerschnitt ?? 0) + rmKosten.IstGesamtpreis;
                                break;
                            case ChargenkostenEnum.RueckmeldungsTyp.Werkzeug:
                                KostenWerkzeug = (KostenWerkzeug ?? 0) + rmKosten.IstGesamtpreis;
                                break;
                            default:
                                // Types without a case add nothing; they are only logged as a
                                // warning.
                                TraceLog.LogWarning($"{method.DeclaringType?.Name}.{method.Name}: Rueckmeldungstyp '{rmKosten.RueckmeldungTyp}' vergessen?");
                                break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Logged and rethrown, so the outer handler logs the exception a second time.
                    TraceLog.LogException(ex);
                    throw;
                }
                try
                {
                    // With nothing produced, no per-piece values and no KostenGesamt are computed
                    // in this run, because every step divides by TotalMengeProduced.
                    if (TotalMengeProduced != decimal.Zero)
                    {
                        var beiBelRm = RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).ToList();
                        //Kosten je Stueck
                        //Zusatzkosten in Einzelkosten umrechnen:
                        decimal? kmeZusatzkostenAnteilEinzel = 0;
                        decimal? kmeEE = 0;
                        // Every finished-goods entry receives the same per-piece rates of the
                        // whole order, whatever its own Menge.
                        foreach (var r in beiBelRm)
                        {
                            //in Einzelkosten umrechnen
                            if (KostenArbeitsplatz != null) r.KostenArbeitsplatz = KostenArbeitsplatz / TotalMengeProduced;
                            if (KostenArbeitsplatzLohn != null) r.KostenArbeitsplatzLohn = KostenArbeitsplatzLohn / TotalMengeProduced;
                            if (KostenFremdfertigung != null) r.KostenFremdfertigung = KostenFremdfertigung / TotalMengeProduced;
                            if (KostenKosten != null) r.KostenKosten = KostenKosten / TotalMengeProduced;
                            if (KostenMaterial != null)
                            {
                                if (KostenMaterialZusatzkostenEinkauf != null)
                                {
                                    // Per-piece material excludes the Einkauf Zusatzkosten:
                                    // KostenMaterial 1000 minus 200 over 400 pieces gives 2 per
                                    // piece.
                                    kmeZusatzkostenAnteilEinzel = (KostenMaterial - KostenMaterialZusatzkostenEinkauf) / TotalMengeProduced;
                                    kmeEE = KostenMaterial / TotalMengeProduced;
                                    r.KostenMaterial = (KostenMaterial - KostenMaterialZusatzkostenEinkauf) / TotalMengeProduced;
                                }
                                else
                                {
                                    r.KostenMaterial = KostenMaterial / TotalMengeProduced;
                                }
                            }
                            if (KostenStillstand != null) r.KostenStillstand = KostenStillstand / TotalMengeProduced;
                            if (KostenStillstandLohn != null) r.KostenStillstandLohn = KostenStillstandLohn / TotalMengeProduced;
                            if (KostenVerschnitt != null) r.KostenVerschnitt = KostenVerschnitt / TotalMengeProduced;
                            if (KostenWerkzeug != null) r.KostenWerkzeug = KostenWerkzeug / TotalMengeProduced;
                            if (ArbeitsplatzAnzahlStunden != null) r.ArbeitsplatzAnzahlStunden = (AnzahlStundenArbeitsplatz ?? 0) / TotalMengeProduced;
                            if (StillstandAnzahlStunden != null) r.StillstandAnzahlStunden = (AnzahlStundenStillstand ?? 0) / TotalMengeProduced;
                            if ((ZusatzkostenGesamt ?? 0) != decimal.Zero || (ZusatzkostenPro1 ?? 0) != 0)
                            {
                                var fertigUmrechnen = false;
                                var zusatzkostenGesamt = ZusatzkostenGesamt;
                                var zusatzkostenGesamtMat = RmKosten.Where(x => x.RueckmeldungTyp != ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).ToList().Sum(p => p.ZusatzkostenGesamt);
                                var zusatzkostenPro1Mat = RmKosten.Where(x => x.RueckmeldungTyp != ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).ToList().Sum(p => (p.ZusatzkostenPro1 ?? 0) * (double)p.Menge);

                                // Zusatzkosten per piece is the order total over the produced
                                // quantity. Pro1 is the sum of Pro1 times Menge of all
                                // non-finished entries over the produced quantity, and Gesamt
                                // scales that by this entry's Menge: for example, 50 over 100
                                // pieces gives 0.5, and with a Menge of 40 Gesamt is 20.
                                r.Zusatzkosten = zusatzkostenGesamt / TotalMengeProduced;
                                r.ZusatzkostenPro1 = zusatzkostenPro1Mat / (double)TotalMengeProduced;
                                r.ZusatzkostenGesamt = (decimal)(zusatzkostenPro1Mat * (double)r.Menge / (double)TotalMengeProduced);

                            }
                            // Manual costs are also spread per piece.
                            if (KostenManuell != null) r.KostenManuell = KostenManuell / TotalMengeProduced;
                            //Kalkulation erneut mit neuer Kostenverteilung durchfuehren
                            var kostenBase = new KostenBaseItem();
                            r.CopyTo(kostenBase, true);
                            var calcConfig = new BerechnungConfig();
                            r.KostenGesamt = kostenBase.CalculateKosten(calcConfig);
                            // Only entries with a positive quantity get their Preis set to the
                            // computed total; a total of 0 is logged separately.
                            if (r.Menge > decimal.Zero)
                            {
                                if ((r.KostenGesamt ?? 0) == 0)
                                {
                                    // Braces are stripped from the batch value only for the log
                                    // text.
                                    TraceLog.LogVerbose($"{method.DeclaringType?.Name}.{method.Name}: FA '{FaBelId}' FM '{r.Artikelnummer}::{r.AuspraegungId}::{r.Charge?.Replace("{", "").Replace("}", "")}' KostenGesamt sind 0.");
                                }
                                else
                                {
                                    TraceLog.LogVerbose($"{method.DeclaringType?.Name}.{method.Name}: FA '{FaBelId}' FM '{r.Artikelnummer}::{r.AuspraegungId}::{r.Charge?.Replace("{", "").Replace("}", "")}' KostenGesamt sind {r.KostenGesamt ?? 0}.");
                                }
                                r.Preis = r.KostenGesamt ?? 0;
                            }
                        }
                        var zk = ZusatzkostenGesamt;
                        var zkGesamtMat = RmKosten.Where(x => x.RueckmeldungTyp != ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).ToList().Sum(p => p.ZusatzkostenGesamt);
                        var zkPro1Mat = RmKosten.Where(x => x.RueckmeldungTyp != ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).ToList().Sum(p => (p.ZusatzkostenPro1 ?? 0) * (double)p.Menge);

                        Zusatzkosten = zk;
                        // After the loop, this order's ZusatzkostenPro1 becomes the per-piece
                        // rate, computed from the non-finished entries in the same way as for each
                        // entry.
                        ZusatzkostenPro1 = zkPro1Mat / (double)TotalMengeProduced;
                        ZusatzkostenGesamt = ZusatzkostenGesamt;
                        var zusatzkostenGesamtBei = RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).Sum(p => p.ZusatzkostenGesamt);
                        var zusatzkostenPro1Bei = RmKosten.Where(x => x.RueckmeldungTyp == ChargenkostenEnum.RueckmeldungsTyp.Fertigmeldung).ToList().Sum(p => (p.ZusatzkostenPro1 ?? 0) * (double)p.Menge);

                        //Alle Positionen in die Gesamtkosten, Selbstkosten und Materialkosten rechnen
                        var kost = new KostenBaseItem();
                        // This order's accumulated sums are copied into a plain KostenBaseItem and
                        // totalled; the result is KostenGesamt, from which EinzelPreis is derived.
                        CopyTo(kost, true);
                        var cc = new BerechnungConfig();
                        KostenGesamt = kost.CalculateKosten(cc);
                    }
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                    throw;
                }

                // The closing log line reports the total, price per piece and the Zusatzkosten
                // values of this order.
                var testEP = $"{method.DeclaringType?.Name}.{method.Name} beendet. FA {FaBelId}  ";
                testEP += $"Gesamtkosten: {KostenGesamt}, Einzelpreis: {EinzelPreis}, Zusatzkosten/Gesamt/Pro1: {Zusatzkosten ?? 0} / {ZusatzkostenGesamt ?? 0} / {ZusatzkostenPro1 ?? 0}";
                TraceLog.LogVerbose(testEP);

                // This order counts as one plus all orders calculated below it: a parent with two
                // sub-orders that have none of their own returns 3.
                return calcCount + 1;
            }
            catch (Exception ex)
            {
                // Errors from the inner blocks reach this handler too and are logged again before
                // rethrowing; with nested sub-orders, each level logs the same exception once
                // more.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Starts a fresh run, in which every reachable order is calculated once.
        /// </summary>
        public int Calculate(Mandant man)
        {
            return Calculate(man, null);
        }

        /// <summary>
        /// Passing the same list across several calls makes orders already calculated in earlier
        /// calls return 0 and keep their current values.
        /// </summary>
        public int Calculate(Mandant man, List<int> calculated)
        {
            return CalculateIntern(man, calculated);
        }
    }
}
