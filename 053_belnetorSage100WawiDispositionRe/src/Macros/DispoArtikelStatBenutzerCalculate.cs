/*
 * Recalculates a per-user article statistics row and that user's totals row after a new dispose
 * quantity is entered, and hands the results back through the macro's parameter list. Execute
 * reads record id, user, quantity, unit price, area and field name from the named parameters. If
 * an area is given, the work goes to DispoCalculator.RecalculateDisponieren. Otherwise the local
 * Recalculate method sets line price, weight, volume and cost values, then adjusts the totals from
 * a sum over the user's changed rows. Results are added as invariant-culture decimal strings, and
 * any exception is logged and returned through cancel and cancelMessage.
 */
using System;
using System.Globalization;
using System.Linq;
using belnetor.Disposition;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Disposition.Helpers;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    /// <summary>
    /// Keeps no instance state; every input arrives in the parameter list, and database access goes
    /// through the inherited Mandant's main device connection and transaction.
    /// </summary>
    public class DispoArtikelStatBenutzerCalculate : MacroProcessBase
    {
        #region Fields

        #endregion


        #region Base

        protected override string Name
        {
            // Returns a fixed literal, so renaming the class does not change the reported name.
            get { return "DispoArtikelStatBenutzerCalculate"; }
        }

        /// <summary>
        /// Always returns the same parameters object it was given, with result entries appended on
        /// success. A false result from the recalculation only suppresses those entries; cancel is
        /// reset to false afterwards. Only exceptions end with cancel set to true.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel,
            ref string cancelMessage)
        {
            try
            {
                // These defaults stand whenever the matching parameter is absent; a missing
                // _RecordId or _Benutzer then fails the checks below.
                int recordId = 0;
                string benutzer = "";
                decimal disponieren = 0;
                decimal raveinzelpreis = 0;
                string bereich = string.Empty;
                string fieldName = string.Empty;

                if (parameters.Any(p => p.Name == "_RecordId"))
                    recordId = ConversionHelper.ToInt32(parameters.TryGetItem("_RecordId")?.Value);
                if (parameters.Any(p => p.Name == "_Benutzer"))
                    benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
                if (parameters.Any(p => p.Name == "_Disponieren"))
                    disponieren = ConversionHelper.ToDecimal(parameters.TryGetItem("_Disponieren")?.Value.FormatUnQuoted(), true);
                if (parameters.Any(p => p.Name == "_RAVEinzelpreis"))
                    raveinzelpreis = ConversionHelper.ToDecimal(parameters.TryGetItem("_RAVEinzelpreis")?.Value.FormatUnQuoted(), true);
                if (parameters.Any(p => p.Name == "_Bereich"))
                    bereich = ConversionHelper.ToString(parameters.TryGetItem("_Bereich")?.Value);
                if (parameters.Any(p => p.Name == "_Field"))
                    fieldName = ConversionHelper.ToString(parameters.TryGetItem("_Field")?.Value);

                // An absent id stays 0 and lands here; the exception is caught below and its
                // message becomes cancelMessage.
                if (recordId <= 0)
                    throw new ApplicationException("Datensatz (RecordId) nicht angegeben.");

                // The user name is only checked here. Recalculate takes the user from the loaded
                // statistics row instead.
                if (string.IsNullOrEmpty(benutzer))
                    throw new ApplicationException("Benutzer nicht angegeben.");

                DisArtikelStatistikBenutzer statistikBenutzerItem;
                TDisArtikelStatistikBenutzer tStatistikBenutzerItem;

                // A whitespace-only area counts as no area. Field name and RAV unit price are used
                // only in this branch.
                if (!string.IsNullOrWhiteSpace(bereich))
                {
                    cancel = !DispoCalculator.RecalculateDisponieren(Mandant, recordId, bereich, fieldName, disponieren, out statistikBenutzerItem, out tStatistikBenutzerItem, raveinzelpreis);
                }
                else
                {
                    cancel = !Recalculate(Mandant, recordId, disponieren, out statistikBenutzerItem, out tStatistikBenutzerItem);
                }

                
                // Each branch leaves the out items null or partly filled when it fails, so the
                // result is published only on success and each item is checked for null again.
                if (!cancel)
                {
                    //Ergebniswerte für npp in Parameterliste aufnehmen
                    if (statistikBenutzerItem != null)
                    {
                        // Null values are sent as 0, and the invariant culture keeps the decimal
                        // separator as a point, so the receiving side need not know the user's
                        // locale.
                        parameters.Add(new NamedParameter("_EinzelpreisBasisME", statistikBenutzerItem.EinzelpreisBasisME.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_EinzelpreisEKME", statistikBenutzerItem.EinzelpreisEKME.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_Gesamtpreis", statistikBenutzerItem.Gesamtpreis.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtGewicht", statistikBenutzerItem.GesamtGewicht.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtVolumen", statistikBenutzerItem.GesamtVolumen.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtWertMEK", statistikBenutzerItem.GesamtWertMEK.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtWertKEK", statistikBenutzerItem.GesamtWertKEK.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtWertLEK", statistikBenutzerItem.GesamtWertLEK.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtpreisRAV", statistikBenutzerItem.GesamtpreisRAV.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtGewichtRAV", statistikBenutzerItem.GesamtGewichtRAV.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtVolumenRAV", statistikBenutzerItem.GesamtVolumenRAV.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtWertMEKRAV", statistikBenutzerItem.GesamtWertMEKRAV.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtWertKEKRAV", statistikBenutzerItem.GesamtWertKEKRAV.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_GesamtWertLEKRAV", statistikBenutzerItem.GesamtWertLEKRAV.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                    }

                    // Totals get a _Summe prefix so they do not clash with the line values of the
                    // same name added above.
                    if (tStatistikBenutzerItem != null)
                    {
                        parameters.Add(new NamedParameter("_SummeGesamtpreis", tStatistikBenutzerItem.Gesamtpreis.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_SummeGesamtGewicht", tStatistikBenutzerItem.GesamtGewicht.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_SummeGesamtVolumen", tStatistikBenutzerItem.GesamtVolumen.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_SummeGesamtWertMEK", tStatistikBenutzerItem.GesamtWertMEK.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_SummeGesamtWertKEK", tStatistikBenutzerItem.GesamtWertKEK.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                        parameters.Add(new NamedParameter("_SummeGesamtWertLEK", tStatistikBenutzerItem.GesamtWertLEK.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), DataTypeSimple.DECIMAL));
                    }
                }

                // Reached after either branch, so a failed recalculation still reports no
                // cancellation and no message.
                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                // Any failure, including divisions by zero in the price or weight formulas, ends
                // here with the exception message as the cancel text.
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// No setup runs before Execute; the data calls open what they need when they run.
        /// </summary>
        protected override void Prepare()
        {
            // nothing to do - connections will be opened on-demand
        }

        /// <summary>
        /// Returns false when the statistics row or the user's totals row cannot be found. On the
        /// second case the statistics row is already loaded and stays in the out parameter. On
        /// success both out values hold the new figures.
        /// </summary>
        private static bool Recalculate(Mandant man, int recordId, decimal disponierenNeu, out DisArtikelStatistikBenutzer statistikBenutzerItem, out TDisArtikelStatistikBenutzer tStatistikBenutzerItem)
        {
            // The first value turns the discount into a fraction; the second is the divisor
            // applied to article volume.
            int prozent = 100;
            int volumen = 1000000;

            // Set first so the out parameter is assigned on the early return when the statistics
            // row is missing.
            tStatistikBenutzerItem = null;

            statistikBenutzerItem =
                DisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(),
                    man.MainDevice.RealTransaction(), recordId);

            if (statistikBenutzerItem == null)
                return false;

            tStatistikBenutzerItem =
                TDisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(),
                    man.MainDevice.RealTransaction(),
                    man.Id, statistikBenutzerItem.Benutzer).FirstOrDefault();

            if (tStatistikBenutzerItem == null)
                return false;

            // The copy keeps the pre-change values, so the totals below can remove this row's old
            // contribution.
            var statistikBenutzerItemOrg = statistikBenutzerItem.Clone();

            statistikBenutzerItem.Disponieren = disponierenNeu;
            // Net price is quantity times base unit price per price unit, less the discount share.
            // Example: quantity 10, unit price 5, price unit 1, discount 20 gives 50 - 50*20/100 =
            // 40. A null operand makes the result null, and a price unit of 0 throws.
            statistikBenutzerItem.Gesamtpreis =
                (statistikBenutzerItem.Disponieren * statistikBenutzerItem.EinzelpreisBasisME) /
                statistikBenutzerItem.PreiseinheitEK -
                (statistikBenutzerItem.Disponieren * statistikBenutzerItem.EinzelpreisBasisME) /
                statistikBenutzerItem.PreiseinheitEK * statistikBenutzerItem.Rabatt / prozent;

            // Without a matching article, weight, volume and cost values keep the figures the row
            // was loaded with.
            var article = DisArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                man.Id, statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID);
            if (article != null)
            {
                var statistik = DisArtikelStatistikData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id,
                    statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID,
                    statistikBenutzerItem.Standort);
                // Cost values are updated only when the location statistics exist. Each is the
                // quantity times the matching base-unit cost.
                if (statistik != null)
                {
                    statistikBenutzerItem.GesamtWertMEK = statistikBenutzerItem.Disponieren * statistik.MEKBasisME;
                    statistikBenutzerItem.GesamtWertKEK = statistikBenutzerItem.Disponieren * statistik.KEKBasisME;
                    statistikBenutzerItem.GesamtWertLEK = statistikBenutzerItem.Disponieren * statistik.LEKBasisME;
                }
                
                // Example: quantity 10, weight 2 and conversion factor 4 gives 10*2/4 = 5.
                statistikBenutzerItem.GesamtGewicht = (statistikBenutzerItem.Disponieren * article.GewichtLME) / article.UmrechnungsFaktorLME;
                // Example: quantity 10 and article volume 500000 gives 10*500000/1000000 = 5.
                statistikBenutzerItem.GesamtVolumen = (statistikBenutzerItem.Disponieren * article.Volumen) / volumen;
            }
            
            // Loaded after the changes above; the sums use the values the query returns, not the
            // in-memory row.
            var list = DisArtikelStatistikBenutzerData
                .GetGeaendertBenutzer(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id,
                    statistikBenutzerItem.Benutzer, statistikBenutzerItem.Standort).ToList();


            // Each total swaps the row's old value for its new one. Example: changed rows sum to
            // 100 including the old price 40, the new price is 30, so 100 - 40 + 30 = 90. Nulls
            // count as 0.
            var gesamtpreis = list.Sum(m => m.Gesamtpreis.GetValueOrDefault()) -
                              statistikBenutzerItemOrg.Gesamtpreis.GetValueOrDefault() +
                              statistikBenutzerItem.Gesamtpreis.GetValueOrDefault();
            var gesamtgewicht = list.Sum(m => m.GesamtGewicht.GetValueOrDefault()) -
                                statistikBenutzerItemOrg.GesamtGewicht.GetValueOrDefault() +
                                statistikBenutzerItem.GesamtGewicht.GetValueOrDefault();
            var gesamtvolumen = list.Sum(m => m.GesamtVolumen.GetValueOrDefault()) -
                                statistikBenutzerItemOrg.GesamtVolumen.GetValueOrDefault() +
                                statistikBenutzerItem.GesamtVolumen.GetValueOrDefault();
            var gesamtwertmek = list.Sum(m => m.GesamtWertMEK.GetValueOrDefault()) -
                                statistikBenutzerItemOrg.GesamtWertMEK.GetValueOrDefault() +
                                statistikBenutzerItem.GesamtWertMEK.GetValueOrDefault();
            var gesamtwertkek = list.Sum(m => m.GesamtWertKEK.GetValueOrDefault()) -
                                statistikBenutzerItemOrg.GesamtWertKEK.GetValueOrDefault() +
                                statistikBenutzerItem.GesamtWertKEK.GetValueOrDefault();
            var gesamtwertlek = list.Sum(m => m.GesamtWertLEK.GetValueOrDefault()) -
                                statistikBenutzerItemOrg.GesamtWertLEK.GetValueOrDefault() +
                                statistikBenutzerItem.GesamtWertLEK.GetValueOrDefault();

            // Only the six totals shown are set here; the RAV totals of the totals row are not
            // touched on this path.
            tStatistikBenutzerItem.Gesamtpreis = gesamtpreis;
            tStatistikBenutzerItem.GesamtGewicht = gesamtgewicht;
            tStatistikBenutzerItem.GesamtVolumen = gesamtvolumen;
            tStatistikBenutzerItem.GesamtWertMEK = gesamtwertmek;
            tStatistikBenutzerItem.GesamtWertKEK = gesamtwertkek;
            tStatistikBenutzerItem.GesamtWertLEK = gesamtwertlek;

            return true;
        }
        #endregion

        #region Progress-Events

        #endregion
    }
}
