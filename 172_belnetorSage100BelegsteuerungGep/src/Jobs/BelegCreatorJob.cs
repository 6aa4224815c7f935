/*
 * Loads every row of a named table or view for the current Mandant, groups the rows into documents
 * and builds, calculates, validates and saves one Beleg per group. Execute calls Prepare itself,
 * so each run rereads the source. Document header values come from each group's first row; every
 * row becomes one article position. Saved handles accumulate in CreatedHandles across runs. A
 * document that fails validation or saving has its errors copied into Errors, and the loop goes on
 * with the next group.
 */
using belnetor.Sage100.Integration;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.Jobs
{
    /// <summary>
    /// Creates documents of one kind (Erfassungsart) from the rows of a table or view. Each row is one article
    /// line: Belegkennzeichen, Konto, Artikelnummer, Menge and optionally Einzelpreis, Belegdatum and Referenz.
    /// Rows with the same Referenz (or, without one, the same Belegkennzeichen and Konto) make one document.
    /// A document that cannot be saved is skipped; its messages are collected in Errors.
    /// </summary>
    public class BelegCreatorJob : PrepareExecuteProcessBase
    {
        private readonly string _tableView;
        private readonly Erfassungsart _erfassungsart;
        /// <summary>
        /// Filled by Prepare with one dictionary per row. Column lookups ignore case.
        /// </summary>
        private List<Dictionary<string, object>> _rows;

        public BelegCreatorJob(Mandant man, string tableView, short erfassungsart) : base(man)
        {
            _tableView = tableView;
            _erfassungsart = (Erfassungsart)erfassungsart;
        }

        /// <summary>Documents saved by the last Execute (BelID).</summary>
        public List<int> CreatedHandles { get; } = new List<int>();

        public override void Prepare()
        {
            if (string.IsNullOrWhiteSpace(_tableView))
                throw new ArgumentNullException("TableView");
            _rows = new List<Dictionary<string, object>>();
            using (var cmd = Mandant.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                // The read takes part in the Mandant's open transaction, so it sees rows written
                // earlier in that transaction.
                cmd.Transaction = Mandant.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT * FROM " + _tableView + " WHERE Mandant = @Mandant";
                var p = cmd.CreateParameter();
                p.ParameterName = "Mandant";
                // Only rows whose Mandant column equals the company id are read, so the source
                // must have a Mandant column.
                p.Value = Mandant.Id;
                cmd.Parameters.Add(p);
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        for (int i = 0; i < r.FieldCount; i++)
                            row[r.GetName(i)] = r.IsDBNull(i) ? null : r.GetValue(i);
                        _rows.Add(row);
                    }
            }
        }

        public override void Execute()
        {
            Prepare();
            // The group key is Referenz when it is a non-empty string. Otherwise it is
            // Belegkennzeichen and Konto joined by "|", for example "VFR|10001". A numeric
            // Referenz is not a string and falls to the second key.
            var belege = _rows.GroupBy(r => Value(r, "Referenz") is string referenz && referenz.Length > 0
                ? referenz
                : ConversionHelper.ToString(Value(r, "Belegkennzeichen")) + "|" + ConversionHelper.ToString(Value(r, "Konto"))).ToList();

            // The meter counts documents rather than rows. It advances once per group and is
            // removed in the finally even when an exception escapes.
            Message.DoMeterInit("autom. Belegerstellung: " + belege.Count + " Beleg(e)", belege.Count);
            try
            {
                foreach (var rows in belege)
                {
                    // Belegkennzeichen, Belegdatum, Konto and Referenz are taken only from the
                    // first row; differing values in later rows of the group are ignored.
                    var kopf = rows.First();
                    var beleg = new Beleg(Mandant, _erfassungsart);
                    beleg.Belegart = new Belegarten(Mandant).Belegart(Mandant, _erfassungsart, ConversionHelper.ToString(Value(kopf, "Belegkennzeichen")));
                    // A missing or NULL Belegdatum gives today's date.
                    beleg.Belegdatum = Value(kopf, "Belegdatum") == null ? DateTime.Today : ConversionHelper.ToDateTime(Value(kopf, "Belegdatum"));
                    beleg.A0Konto = ConversionHelper.ToString(Value(kopf, "Konto"));
                    // The invoice recipient is set to the same account as the document account.
                    beleg.VKRechnungsempfaenger = beleg.A0Konto;
                    beleg.Referenznummer = ConversionHelper.ToString(Value(kopf, "Referenz"));
                    foreach (var row in rows)
                    {
                        var position = new BelegPosition(beleg);
                        position.Initialize(Positionstyp.Artikel);
                        position.SetArtikel(ConversionHelper.ToString(Value(row, "Artikelnummer")), 0);
                        position.Menge = ConversionHelper.ToDecimal(Value(row, "Menge"));
                        position.Einzelpreis = ConversionHelper.ToDecimal(Value(row, "Einzelpreis"));
                        position.RefreshBasismenge(true);
                        beleg.Positionen.Add(position);
                    }
                    // Positions are numbered and totals calculated before Validate and Save see
                    // the document.
                    beleg.Renumber();
                    beleg.Calculate();
                    // Save runs only when Validate succeeds. An exception thrown by either is not
                    // caught here and ends the remaining groups.
                    if (beleg.Validate() && beleg.Save())
                        CreatedHandles.Add(beleg.Handle);
                    else
                        beleg.Errors.CopyTo(Errors);
                    Message.DoMeterUpdate();
                }
            }
            finally
            {
                Message.DoMeterRemove();
            }
        }

        /// <summary>
        /// A column absent from the row yields null.
        /// </summary>
        private static object Value(Dictionary<string, object> row, string column) => row.TryGetValue(column, out var v) ? v : null;
    }
}
