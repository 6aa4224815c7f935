/*
 * Collects the conditions to print for one sales document position and writes them as rows to the
 * print table. A text position carrying the condition caption gets the grouped conditions of its
 * article group. Any other position gets its own conditions, but only when the document type's
 * USER_IstKonditionenDrucken field is true. Rows are first buffered in a list, then the data
 * source is registered and the non-zero rows are saved. A second method removes the generated
 * print text of a caption position.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Konditionen.Print.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Print.Entities;
using System.Collections.Generic;
using belnetor.Sage100.Wawi.Konditionen;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Properties;

namespace belnetor.Sage100.Wawi.Konditionen.Print
{
    public class PrintKonditionenBelegAbf
    {
        private Mandant _mandant;
        private Beleg _beleg;
        private BelegPosition _position;
        /// <summary>
        /// Filled by the private Prepare overload, then saved at the end of the public Prepare.
        /// </summary>
        private List<KonditionenPrintItem> _printKonditionen = new List<KonditionenPrintItem>();
        private belnetor.Sage100.Integration.Print.PrintEngine _printEngine = new belnetor.Sage100.Integration.Print.PrintEngine();

        public PrintKonditionenBelegAbf(Mandant man, Beleg beleg, 
            BelegPosition position, belnetor.Sage100.Integration.Print.PrintEngine printEngine)
        {
            _mandant = man;
            _beleg = beleg;
            _position = position;
            _printEngine = printEngine;
        }

        public void Prepare()
        {
            try
            {
                if (_position.Positionstyp == Positionstyp.ArtikelText)
                {
                    // Text positions without the caption produce no rows and skip data source
                    // registration.
                    if (_position.Langtext.IndexOf(Resources.KondCaptionGroupFuss) <= -1) { return; }

                    // Sorted by Ebene, then StaffelMenge, so rows are built, and call
                    // NextDruckIndex, in that order.
                    var konditionen = (from c in PosContainer.GetGroupedKonditionen(_mandant, _beleg, _position.Artikelgruppe)
                        orderby c.Ebene,
                                    c.StaffelMenge
                                    select c).ToList();

                    // Konditionen werden direkt in der TempTable gespeichert
                    foreach (var kondition in konditionen)
                    {
                        // Amounts are rounded to two places with banker's rounding, so 12.345
                        // becomes 12.34; a missing amount becomes 0.
                        Prepare(_printEngine, kondition, System.Decimal.Round(kondition.Betrag ?? 0, 2));
                    }
                }
                else
                {
                    var belegart = BelegartenData.GetVk(_mandant, _beleg.Kennzeichen, true);
                    var belegartIstKonditionenDrucken = belegart.UserDefinedFields["USER_IstKonditionenDrucken"];
                    // When the document type does not enable this field, no conditions are printed
                    // for article positions.
                    if (!ConversionHelper.ToBoolean(belegartIstKonditionenDrucken.Value)) { return; }

                    // ReSharper disable once ReturnValueOfPureMethodIsNotUsed
                    var konditionen = KonditionenManager.GetKonditionen(_mandant, _position);
                    foreach (var kondition in konditionen.OrderBy(p => p.Ebene).ThenBy(p => p.StaffelMenge))
                    {
                        // Unlike the caption branch, the rounded amount is negated here, so 3.456
                        // becomes -3.46.
                        Prepare(_printEngine, kondition, decimal.Round(kondition.Betrag ?? 0, 2) * -1);
                    }
                }

                // The data source is registered as soon as any row was buffered, even if all
                // amounts are zero; rows with a zero amount are not saved.
                if (_printKonditionen.Count > 0)
                {
                    _printEngine.AddUseDatasources(PrintConstants.DataSourcePrintEngineKonditionen, _beleg.Erfassungsart);
                    _printKonditionen.ForEach(p =>
                    {
                        if (p.KonditionenBetrag != 0)
                            KonditionenPrintData.Save(_mandant, p);
                    });
                }
            }
            catch (System.Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        private void Prepare(belnetor.Sage100.Integration.Print.PrintEngine printEngine, KonditionAbfItem kondition, decimal betrag)
        {
            // Only conditions of type Konditionssatz become rows.
            if (kondition.KonditionTyp != Constants.KonditionTyp.Konditionssatz) { return; }

            _printKonditionen.Add(new KonditionenPrintItem(printEngine, kondition, betrag));
        }

        public void UpdatePrintPositionTextLangtexte()
        {
            try
            {
                if (_position.Positionstyp != Positionstyp.ArtikelText) { return; }

                var sql = "select Langtext from KHKVKBelegePositionen with(readuncommitted) where Mandant = @Mandant AND BelPosId = @BelPosID";
                // Reads the stored long text rather than the in-memory one, which
                // PrintHelper.Prepare may have replaced; the read takes uncommitted data.
                var text = _mandant.MainDevice.ExecuteScalar<string>(sql, new { Mandant = _mandant.Id, BelPosID = _position.Handle });
                if (ConversionHelper.ToString(text).Contains(Resources.KondCaptionGroupFuss))
                {
                    // Deletes the print text row keyed by this connection and the current table
                    // item index.
                    sql = $"delete from tELBELORPrintPositionText where ConnID = @ConnID and ID = @ID";
                    _mandant.MainDevice.Execute(sql, new { ConnID = _printEngine.ConnectionID, ID = _printEngine.CurrentTableItemIndex });
                }

            }
            catch (System.Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
    }
}
