/*
 * Plain data holder for one column setting: the Mandant, the table and column names, and whether
 * that column is flagged as a key field.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mutation.Data
{
    public class MutTabelleSpalteItem
    {
        public short Mandant { get; set; }
        public string Tabelle { get; set; }
        public string Spalte { get; set; }
        public bool IstKeyField { get; set; }
    }
}
