/*
 * Export first checks every requested unit and collects its pallet lines. Only when no unit is
 * missing does it write the file, draw the export number and stamp ExportiertDatum on all
 * requested units. Missing units are gathered in Erros rather than thrown, so callers read Erros
 * after Export. ExportId stays 0 when a run stops on an error.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO
{
    /// <summary>
    /// Exports transport units to a file: one line per pallet on a unit (unit; shipping unit;
    /// year; article; base quantity), then marks the units exported. ExportId is the protocol
    /// number of the run (counter "abaTransporteinheitenExport"); an unknown unit is an error.
    /// </summary>
    public class TransporteinheitManager
    {
        private readonly Mandant _man;
        private readonly string[] _units;
        /// <summary>
        /// Gets error 25020 once per missing unit; any entry stops the file write.
        /// </summary>
        public ApplicationStateInfo Erros { get; } = new ApplicationStateInfo();
        public int ExportId { get; private set; }

        public TransporteinheitManager(Mandant man, string[] units)
        {
            _man = man;
            _units = units;
        }

        public void Export(string dest)
        {
            // This connection and transaction serve both the existence check and the export
            // counter.
            var conn = _man.MainDevice.RealConnection();
            var trans = _man.MainDevice.RealTransaction();
            var lines = new System.Collections.Generic.List<string>();
            foreach (var unit in _units)
            {
                if (TransporteinheitData.Get(conn, trans, _man.Id, unit) == null)
                {
                    Erros.AppendError(25020, $"Transporteinheit {unit} ist nicht vorhanden.");
                    // The loop goes on, so a single run reports every missing unit.
                    continue;
                }
                // One line per pallet position, ordered by shipping unit, then StID. For example,
                // unit T1 with one pallet of two positions yields two lines, each starting "T1;".
                // A unit without pallets adds no lines.
                lines.AddRange(_man.MainDevice.Query<dynamic>(
                    "select p.Versandeinheit, p.Belegjahr, pos.Artikelnummer, pos.MengeBasis from abaPaletten p "
                    + "join abaPalettenPos pos on pos.Mandant = p.Mandant and pos.Versandeinheit = p.Versandeinheit and pos.Belegjahr = p.Belegjahr "
                    + "where p.Mandant = @Mandant and p.Transporteinheit = @unit order by p.Versandeinheit, pos.StID", new { Mandant = _man.Id, unit })
                    .Select(r => (string)string.Join(";", unit, r.Versandeinheit, r.Belegjahr, r.Artikelnummer, r.MengeBasis)));
            }
            // No file, no counter draw and no stamps; ExportId keeps its earlier value.
            if (Erros.Any()) return;
            // Overwrites dest; if no unit has pallets, the file is empty.
            File.WriteAllLines(dest, lines);
            ExportId = DapperIntegration.GetTan(conn, _man.Id, "dbo.abaGetPalettenTan", "abaTransporteinheitenExport", 1, trans);
            // Dapper expands @units into the in list, so every requested unit is marked, including
            // those that gave no lines.
            _man.MainDevice.Execute("update abaTransporteinheiten set ExportiertDatum = @Datum where Mandant = @Mandant and Transporteinheit in @units",
                new { Datum = DateTime.Now, Mandant = _man.Id, units = _units });
        }
    }
}
