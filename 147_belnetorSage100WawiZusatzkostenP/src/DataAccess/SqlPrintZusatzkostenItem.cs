/*
 * Builds a parameterized SQL INSERT, without executing it, that stores one additional-cost item as
 * a row of the print engine's temporary print table. SaveCommand formats one shared column
 * template twice: once bare for the column list and once with "@" for the placeholder list.
 * FillCommand then binds a value for every column from the item, its cost type, the client's
 * currency settings and the print engine's current print state. NextDruckIndex is called once for
 * each built command, so each command takes its own print index.
 */
using System.Text;
using Renlarex.OfficeLine.Data;
using belnetor.OfficeLine.Integration.Print;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using BasicFunctions = belnetor.Sage100.Wawi.Zusatzkosten.Helper.BasicFunctions;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.DataAccess
{
    internal static class SqlPrintZusatzkostenItem
    {
        internal static IGenericCommand SaveCommand(ZusatzkostenItem zkItem, PrintEngineBelegAbf printEngine)
        {
            StringBuilder SQL = new StringBuilder();

            // The data source name comes from the print engine for its temp-table mode (where Clear/Update read),
            // not from a fixed table name.
            SQL.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintZusatzkosten", abaEnum.DataSourceModus.TemporaereTabelle));
            // An empty prefix gives the column list, so "{0}ConnID " becomes "ConnID ". The same
            // template with "@" gives "@ConnID " in the VALUES part, so columns and placeholders
            // always match in count and order.
            SQL.Append(string.Format(SqlInsertCommandTemplate(), ""));
            SQL.Append(") VALUES (");
            SQL.Append(string.Format(SqlInsertCommandTemplate(), "@"));
            SQL.Append(")");

            IGenericCommand myCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(SQL.ToString(), true);
            FillCommand(zkItem, printEngine, myCommand);

            return myCommand;
        }

        /// <summary>
        /// This is the only source of the column list for both halves of the INSERT. A column added
        /// here needs a matching AppendInParameter in FillCommand with the same name, or the
        /// statement gets a placeholder without a value.
        /// </summary>
        private static string SqlInsertCommandTemplate()
        {
            StringBuilder SQL = new StringBuilder();

            SQL.Append("{0}ConnID ");
            SQL.Append(", {0}ID");
            SQL.Append(", {0}InfodruckId");
            SQL.Append(", {0}InfodruckDatum");
            SQL.Append(", {0}DruckIndex");
            SQL.Append(", {0}BelID");
            SQL.Append(", {0}ZusatzkostenID");
            SQL.Append(", {0}Kostenart");
            SQL.Append(", {0}Bezeichnung");
            SQL.Append(", {0}GesamtBetragEW");
            SQL.Append(", {0}UmlageBasis");
            SQL.Append(", {0}UmlageBasisME");
            SQL.Append(", {0}Umlageverfahren");
            SQL.Append(", {0}UmlageverfahrenBezeichnung");
            SQL.Append(", {0}Preisfindung");
            SQL.Append(", {0}Betrag");
            SQL.Append(", {0}Prozentsatz");
            SQL.Append(", {0}Kreditor");
            SQL.Append(", {0}KreditorBezeichnung");
            SQL.Append(", {0}Sachkonto");
            SQL.Append(", {0}Gegenkonto");
            SQL.Append(", {0}Prioritaet");
            SQL.Append(", {0}Wkz");
            SQL.Append(", {0}Rechnungskostenart");

            return SQL.ToString();
        }

        /// <summary>
        /// Binds one parameter per template column, named like the placeholders without the "@"
        /// prefix. Amounts, basis and creditor come from the item itself; description, method,
        /// accounts and priority come from its ZusatzkostenArt.
        /// </summary>
        private static void FillCommand(ZusatzkostenItem zkItem, PrintEngineBelegAbf printEngine, IGenericCommand command)
        {
            command.AppendInParameter("ConnID", typeof(int), printEngine.ConnectionID);
            command.AppendInParameter("ID", typeof(int), printEngine.currentTableItemIndex);
            command.AppendInParameter("InfodruckId", typeof(int), printEngine.InfodruckID);
            command.AppendInParameter("InfodruckDatum", typeof(System.DateTime), printEngine.InfodruckDatum);
            // NextDruckIndex is called here, so every FillCommand call consumes a value from the
            // engine. DruckIndex belongs to the print table key together with ConnID, ID,
            // InfodruckId and InfodruckDatum.
            command.AppendInParameter("DruckIndex", typeof(short), printEngine.NextDruckIndex());
            // Without a document the row is still written, with BelID 0.
            if (printEngine.Beleg != null)
                command.AppendInParameter("BelID", typeof(int), printEngine.Beleg.Handle);
            else
                command.AppendInParameter("BelID", typeof(int), 0);
            command.AppendInParameter("ZusatzkostenID", typeof(int), zkItem.Id);
            command.AppendInParameter("Kostenart", typeof(string), zkItem.Kostenart);
            command.AppendInParameter("Bezeichnung", typeof(string), zkItem.ZusatzkostenArt.Bezeichnung);
            command.AppendInParameter("GesamtBetragEW", typeof(decimal), zkItem.GesamtBetragEw);
            command.AppendInParameter("UmlageBasis", typeof(decimal), zkItem.UmlageBasis);
            command.AppendInParameter("UmlageBasisME", typeof(string), zkItem.UmlageBasisME);
            // The enum is stored as its short value, and its readable name goes into the next
            // column.
            command.AppendInParameter("Umlageverfahren", typeof(short), (short)zkItem.ZusatzkostenArt.Umlageverfahren);
            command.AppendInParameter("UmlageverfahrenBezeichnung", typeof(string),
                                    BasicFunctions.ZusatzkostenUmlageverfahrenBezeichnung(zkItem.ZusatzkostenArt.Umlageverfahren));
            command.AppendInParameter("Preisfindung", typeof(short), (short)zkItem.ZusatzkostenArt.Preisfindung);
            command.AppendInParameter("Betrag", typeof(decimal), zkItem.Betrag);
            command.AppendInParameter("Prozentsatz", typeof(decimal), zkItem.Prozentsatz);
            command.AppendInParameter("Kreditor", typeof(string), zkItem.Kreditor);
            // The creditor's display text is looked up through the client for each item, not taken
            // from the item.
            command.AppendInParameter("KreditorBezeichnung", typeof(string), BasicFunctions.KreditorMatchcode(printEngine.Mandant, zkItem.Kreditor));
            command.AppendInParameter("Sachkonto", typeof(string), zkItem.ZusatzkostenArt.Sachkonto);
            command.AppendInParameter("Gegenkonto", typeof(string), zkItem.ZusatzkostenArt.Gegenkonto);
            command.AppendInParameter("Prioritaet", typeof(short), zkItem.ZusatzkostenArt.Prioritaet);
            // The currency code comes from the client's currency manager rather than from the
            // item.
            command.AppendInParameter("Wkz", typeof(string), printEngine.Mandant.WaehrungsManager.GetEigenwaehrung(-1).Wkz);
            command.AppendInParameter("Rechnungskostenart", typeof(string), zkItem.ZusatzkostenArt.Rechnungskostenart);
        }
    }
}
