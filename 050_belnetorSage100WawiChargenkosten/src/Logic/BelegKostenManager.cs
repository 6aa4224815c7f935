/*
 * Calculates batch prices and gross earnings for document positions of a client, and each
 * calculation is gated by the Chargenkosten license check. CalcVkRoherloes averages the stored
 * sales prices of the batches booked on a position and derives its gross earnings from that
 * average. SetChargenPreis first validates a position of an internal delivery note. It then
 * gathers the position's batches, either from its own storage locations or from a basis document
 * type, and writes new prices back to the stored batch records, but only when values changed.
 * RecalculateChargenpreisEinkauf hands a bulk recalculation over to the data layer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Chargenkosten.Entities;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Data;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.GARRITIX;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    public class BelegKostenManager
    {
        #region Fields
        private readonly Mandant _man;
        /// <summary>
        /// Supplies the sales calculation mode (BerechnungModusVk) and whether stored purchase
        /// prices are overwritten (EkEinzelpreisOverwrite).
        /// </summary>
        public readonly KostenConfig Config;
        /// <summary>
        /// BasicFunctions reads this to fill NurChargenMitBestand; the constructor does not set it,
        /// so it starts as false.
        /// </summary>
        private bool _calcChargenMitBestandOnly;
        private static readonly string ModulName = "Chargenkosten";

        #endregion Fields

        #region Constructor
        public BelegKostenManager(Mandant man, KostenConfig config)
        {
            _man = man;
            Config = config;
        }

        #endregion Constructor

        #region Properties
        public bool CalcChargenMitBestandOnly
        {
            get { return _calcChargenMitBestandOnly; }
            set { _calcChargenMitBestandOnly = value; }
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Field checks that decide whether CalcVkRoherloes has anything to do. Article and
        /// bill-of-material positions qualify. Zero quantity, zero unit price or no storage
        /// locations stop the calculation, and the last check keeps the storage location loop from
        /// running on null.
        /// </summary>
        private bool CalculateVkRoherloesRequired(BelegPosition pos)
        {
            // Wenn Berechnung für Verkauf nicht durchgeführt werden soll gleich abbrechen
            if (Config.BerechnungModusVk == ChargenkostenEnum.ChargenpreisBerechnungsmodus.BerechnungOhne)
                return false;
            // Wenn kein Artikel gesetzt ist, gleich raus
            if (pos.Positionstyp != Positionstyp.Artikel && pos.Positionstyp != Positionstyp.Stueckliste)
                return false;
            // Wenn die Menge 0 ist gleich raus
            if (pos.MengeBasis == 0)
                return false;
            // Wenn der Einzelpreis 0 ist gleich raus
            if (pos.Einzelpreis == 0)
                return false;
            // Wenn kein Lagerplatz gesetzt ist gleih raus
            if (pos.Lagerplatz == null)
                return false;
            return true;
        }

        public void CalcVkRoherloes(BelegPosition pos)
        {
            // Without a valid license the position is left untouched.
            if (!SecurityHelper.LicValid(_man, new ApplicationStateInfo(), ModulName,
                    SecurityParameter.SecurityApps.Chargenkosten))
                return;

            if (!CalculateVkRoherloesRequired(pos))
                return;

            var anzahlChargen = (long) 0;
            decimal summeEkEinzelPreise = 0;
            // Example: a Handels-ME factor of 0 becomes 1, and a packaging factor of 6 then gives
            // 6. A factor of 2 with packaging factor 0 stays 2.
            decimal umrechnungsfaktorListenBasis = pos.UmrechnungsfaktorHandelME;
            if (umrechnungsfaktorListenBasis == 0) umrechnungsfaktorListenBasis = 1;
            if (pos.VKUmrechnungsfaktorVerpackungsME > 0) umrechnungsfaktorListenBasis *= pos.VKUmrechnungsfaktorVerpackungsME;
            // Only storage locations that hold batch entries count. Each entry adds its stored
            // PreisVk times the factor. An entry without a stored record adds 0 but is still
            // counted, which lowers the average.
            foreach (var lp in pos.Lagerplatz.Where(c => c.ChargenCollection != null && c.ChargenCollection.Any()).Select(c => c.ChargenCollection))
            {
                foreach (ChargenEintrag ce in lp)
                {
                    var chargenPreis = ChargenKostenData.Get(_man, pos.Artikelnummer, pos.AuspraegungsHandle, ce.Charge);
                    var ekEinzelpreis = chargenPreis != null ? chargenPreis.PreisVk ?? 0 : 0;
                    summeEkEinzelPreise += ekEinzelpreis * umrechnungsfaktorListenBasis;
                }
                anzahlChargen += lp.Count;
            }
            // With no batches there is no average, so both VK fields keep their previous values.
            if (anzahlChargen == 0) return;
            // Example: factor 2 and batch prices PreisVk 3 and 5 give a sum of 16 over 2 entries,
            // so the average is 8. With GesamtpreisInternEW 100 and Menge 10, the gross earnings
            // are 100 − 8 × 10 = 20.
            pos.VKMittlererEKPreis = summeEkEinzelPreise / anzahlChargen;
            pos.VKRoherloes = pos.GesamtpreisInternEW - (pos.VKMittlererEKPreis * pos.Menge);
        }

        /// <summary>
        /// Each batch of the position is priced on its own. Exceptions are logged and rethrown, so
        /// a failing batch stops the remaining ones.
        /// </summary>
        public void SetChargenPreis(BelegPosition pos)
        {
            if(!ValidateSetChargenpreis(pos))
                return;

            decimal summeEkEinzelPreise = 0;
            var chargen = GetChargen(pos);

            foreach (string charge in chargen.Select(c => c.Charge))
            {
                try
                {
                    // A missing record yields zeros for all stored values; a price is still
                    // computed, but nothing is written for it.
                    var chargenPreis = ChargenKostenData.Get(_man, pos.Artikelnummer, pos.AuspraegungsHandle, charge);
                    var ekChargenPreis = chargenPreis != null ? chargenPreis.Preis ?? 0 : 0;
                    var ewChargen = chargenPreis != null ? chargenPreis.PreisEk ?? 0 : 0;
                    var kostenManuell = chargenPreis != null ? chargenPreis.KostenManuell ?? 0 : 0;
                    // The batch's stored additional costs per unit, as a total for the line.
                    summeEkEinzelPreise = (chargenPreis != null ? chargenPreis.Zusatzkosten ?? 0 : 0) * pos.MengeBasis;

                    // The stored price is recalculated only if none exists yet or the
                    // configuration forces overwriting; otherwise this batch is left as it is.
                    if (ekChargenPreis == 0 || Config.EkEinzelpreisOverwrite)
                    {
                        //Wenn ein Zusatzkostentotal hinterlegt ist diese Kosten anhand der Positionsmenge pro Einheit berechnen
                        var zusatzkosten = Decimal.Round(summeEkEinzelPreise / pos.MengeBasis, 4);
                        // Example: Zusatzkosten 0.5 and MengeBasis 10 give a line total of 5 and
                        // zusatzkosten 0.5. GesamtpreisInternEW 100 gives ewEinzelPreis 10. With a
                        // stored KostenManuell of 0.2, the unit price below is (100 + 5) / 10 +
                        // 0.2 = 10.7, rounded to four places.
                        var ewEinzelPreis = Decimal.Round(pos.GesamtpreisInternEW / pos.MengeBasis, 4);
                        decimal kostenManuellProZusatzkostenEinheit = 0;
                        decimal kostenManuellGesamt = 0;
                        // Manual cost allocations of type Rohertrag are summed. The sum is then
                        // spread over the batch's total quantity from finish reports and goods
                        // receipts, looked up by the key Artikel::Auspraegung::Charge. For
                        // example, 50 over 30 + 70 units gives 0.5 per unit, and a total quantity
                        // of zero gives 0.
                        var kostenManuellZuordnungen = ChargenKostenDataItemData.GetList(_man, pos.Artikelnummer, pos.AuspraegungsHandle, charge).Where(c => c.Zuordnungsart == (int)ChargenkostenEnum.ChargenKostenZuordnungArt.Rohertrag).ToList();
                        if (kostenManuellZuordnungen.Any())
                        {
                            kostenManuellGesamt = kostenManuellZuordnungen.Sum(c => c.Betrag ?? 0);
                            var chargekey = string.Join("::", pos.Artikelnummer, pos.AuspraegungsHandle, charge);
                            var fmChargenMenge = RmKostenData.GetFertigmeldungenChargenmenge(_man,new List<string>(){ chargekey });
                            var wawsChargenMenge = RmKostenData.GetWareneingangsBelegeChargenmenge(_man,new List<string>(){ chargekey });
                            var totalMenge = fmChargenMenge + wawsChargenMenge;
                            kostenManuellProZusatzkostenEinheit = totalMenge == 0 ? 0 : kostenManuellGesamt / totalMenge;
                        }
                        // The price uses the KostenManuell already stored on the record, not the
                        // per-unit value derived above; that value is only written to the record.
                        var vkEinzelPreis = Decimal.Round((pos.GesamtpreisInternEW + summeEkEinzelPreise) / pos.MengeBasis + kostenManuell, 4);
                        try
                        {
                            // Custom GARRITIX hooks may change the price; their result in EinzelPreisEw
                            // replaces the computed value.
                            var calc = new GarritixContextChargenPreisCalculator(_man, pos, vkEinzelPreis);
                            _man.ExecuteGARRITIX(
                                                    GarritixHelper.GetDefinitionListname(
                                                        ChargenkostenEnum.AbaGarritixListId.belnetorChargenPreisCalculatorSetChargenPreis),
                                                    calc);
                            vkEinzelPreis = calc.EinzelPreisEw;
                        }
                        catch (Exception ex)
                        {
                            TraceLog.LogException(ex);
                            throw;
                        }

                        // Only existing batch records are updated; no record is created here.
                        if (chargenPreis != null)
                        {
                            // Fields are changed only when the price, EK price, additional costs
                            // or manual per-unit costs differ from the stored values.
                            if (ekChargenPreis != vkEinzelPreis || ewChargen != ewEinzelPreis || chargenPreis.Zusatzkosten.GetValueOrDefault() != zusatzkosten|| chargenPreis.KostenManuell.GetValueOrDefault() != kostenManuellProZusatzkostenEinheit)
                            {
                                //Chargenpreis in den Zwischenspeicher schreiben
                                chargenPreis.Preis = vkEinzelPreis;
                                chargenPreis.PreisEk = ewEinzelPreis;
                                if (chargenPreis.Zusatzkosten.GetValueOrDefault() != zusatzkosten)
                                {
                                    chargenPreis.Zusatzkosten = zusatzkosten;
                                    // ZusatzkostenPro1 keeps the unrounded per-unit value as a
                                    // double, while Zusatzkosten holds the value rounded to four
                                    // places.
                                    chargenPreis.ZusatzkostenPro1 = (Double)summeEkEinzelPreise / (Double)pos.MengeBasis;
                                }
                                if (chargenPreis.KostenManuell.GetValueOrDefault() != kostenManuellProZusatzkostenEinheit)
                                {
                                    chargenPreis.KostenManuell = kostenManuellProZusatzkostenEinheit;
                                    chargenPreis.KostenManuellGesamt = kostenManuellGesamt;
                                }
                                // PreisLager and PreisVk are recalculated after the other fields
                                // are set, so CalculateKosten sees the new values under the
                                // warehouse and the sales configuration.
                                chargenPreis.PreisLager = chargenPreis.CalculateKosten(BerechnungConfigData.GetConfig(_man, ChargenkostenEnum.BerechnungConfigMode.Lager));
                                chargenPreis.PreisVk = chargenPreis.CalculateKosten(BerechnungConfigData.GetConfig(_man, ChargenkostenEnum.BerechnungConfigMode.Verkauf));
                                chargenPreis.IstKostenGeaendert = true;
                            }
                            // The update is sent only when the record reports itself dirty.
                            if (chargenPreis.IsDirty)
                                ChargenKostenData.Update(_man, chargenPreis, true);
                        }
                    }
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                    throw;
                }
            }
        }

        /// <summary>
        /// Returns 0 without doing any work if the license check fails; otherwise it returns the
        /// data layer's result. A null options object fails only after the license check and is
        /// logged like any other exception before it is rethrown.
        /// </summary>
        public int RecalculateChargenpreisEinkauf(Helper.RecalcOptions recalcOptions)
        {
            try
            {
                if (!SecurityHelper.LicValid(_man, new ApplicationStateInfo(), ModulName,
                    SecurityParameter.SecurityApps.Chargenkosten))
                    return 0;
                if (recalcOptions == null)
                    throw new ArgumentNullException("recalcOptions");
                return BelegKostenData.RecalculateChargenpreisEinkauf(_man, recalcOptions);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }

        private bool ValidateSetChargenpreis(BelegPosition pos)
        {
            // The mode comes from the document type's user property USER_ChargenpreisModus, and
            // None disables pricing.
            var modus = (Constants.ChargenPreisCalculateModus)
                ConversionHelper.ToInt16(pos.Parent.Belegart.UserProperties(_man)["USER_ChargenpreisModus"].Value);
            if (modus == Constants.ChargenPreisCalculateModus.None) return false;
            // Unlike the VK path, only plain article positions of internal delivery notes qualify.
            // Zero totals, quantity or unit price are rejected, and the license is checked last.
            if (pos.Positionstyp != Positionstyp.Artikel) return false;
            if (pos.Parent.Erfassungsart != Erfassungsart.InternerLieferschein) return false;
            if (pos.GesamtpreisInternEW == 0) return false;
            if (pos.Menge == 0) return false;
            if (pos.Einzelpreis == 0) return false;
            if (!SecurityHelper.LicValid(_man, new ApplicationStateInfo(), ModulName,
                    SecurityParameter.SecurityApps.Chargenkosten))
                return false;
            return true;
        }

        private List<ChargenEintrag> GetChargen(BelegPosition pos)
        {
            // An empty or "AKT" basis document type (any case) uses the batches on the position's
            // own storage locations. Any other value loads the batches of that basis document type
            // for the position's process handle.
            var belartBasis = ConversionHelper.ToString(pos.Parent.Belegart.UserProperties(_man)["USER_ChargenpreisBasisBelegart"].Value);
            if (String.IsNullOrWhiteSpace(belartBasis) || belartBasis.ToLower() == "AKT".ToLower())
            {
                // hier wird relativ schnell abgeschätzt ob eine Charge enthalten ist, ansonsten return empty list
                if (pos.Lagerplatz == null)
                    return new List<ChargenEintrag>();
                return pos.Lagerplatz.Where(c => c.ChargenCollection != null && c.ChargenCollection.Any()).
                            SelectMany(c => c.ChargenCollection).ToList();
            }
            else
            {
                // The stored process position handle is used when it is positive; otherwise
                // VorgangspositionsHandleNew is used.
                var vopHandle = pos.VorgangspositionsHandle > 0 ? pos.VorgangspositionsHandle : pos.VorgangspositionsHandleNew;
                return DataAccess.BelegData.GetChargen(_man, vopHandle, belartBasis);
            }
        }

        #endregion Methods
    }
}
