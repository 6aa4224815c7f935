/*
 * Builds a parameterized SQL INSERT, without executing it, that stores one split share of an
 * additional-cost item in the print engine's temporary split print table. The column template is
 * formatted bare for the column list and with "@" for the placeholders. FillCommand binds one
 * value per column from the split item, its parent cost item, the document position it refers to
 * and the print engine's state.
 */
using System.Text;
using Renlarex.OfficeLine.Data;
using belnetor.OfficeLine.Integration.Print;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.DataAccess
{
    internal static class SqlPrintZusatzkostenSplitItem
    {
        internal static IGenericCommand SaveCommand(ZusatzkostenSplitItem zkSplitItem, PrintEngineBelegAbf printEngine)
        {
            StringBuilder SQL = new StringBuilder();

            SQL.AppendFormat(" INSERT INTO {0} ( ", printEngine.DataSourceNameEkVk("AbaPrintZusatzkostenSplit", abaEnum.DataSourceModus.TemporaereTabelle));
            SQL.Append(string.Format(SqlInsertCommandTemplate(), ""));
            SQL.Append(") VALUES (");
            SQL.Append(string.Format(SqlInsertCommandTemplate(), "@"));
            SQL.Append(")");

            IGenericCommand myCommand = printEngine.Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(SQL.ToString(), true);
            FillCommand(zkSplitItem, printEngine, myCommand);

            return myCommand;
        }

        /// <summary>
        /// The order of columns here fixes the order in both halves of the INSERT, and FillCommand
        /// must bind a parameter for each name listed.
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
            SQL.Append(", {0}BelPosID");
            SQL.Append(", {0}ZusatzkostenID");
            SQL.Append(", {0}SplitID");
            SQL.Append(", {0}Faktor");
            SQL.Append(", {0}BetragEW");
            SQL.Append(", {0}UmlageBasis");
            SQL.Append(", {0}UmlageBasisME");
            SQL.Append(", {0}Wkz");
            SQL.Append(", {0}Position");
            SQL.Append(", {0}Artikelnummer");
            SQL.Append(", {0}ArtikelBezeichnung1");
            SQL.Append(", {0}RahmenvertragId");

            return SQL.ToString();
        }

        private static void FillCommand(ZusatzkostenSplitItem zkSplitItem, PrintEngineBelegAbf printEngine, IGenericCommand command)
        {
            // The owning cost item is reached through the split's collection, so the split must
            // belong to a collection that has a parent item; that item's Id fills ZusatzkostenID.
            ZusatzkostenItem parentItem = zkSplitItem.ParentCollection.ParentZusatzkostenItem;

            command.AppendInParameter("ConnID", typeof(int), printEngine.ConnectionID);
            command.AppendInParameter("ID", typeof(int), printEngine.currentTableItemIndex);
            command.AppendInParameter("InfodruckId", typeof(int), printEngine.InfodruckID);
            command.AppendInParameter("InfodruckDatum", typeof(System.DateTime), printEngine.InfodruckDatum);
            // Each call takes the next print index from the engine, and that index separates rows
            // that share ConnID, ID, InfodruckId and InfodruckDatum in the table key.
            command.AppendInParameter("DruckIndex", typeof(int), printEngine.NextDruckIndex());
            if (printEngine.Beleg != null)
                command.AppendInParameter("BelID", typeof(int), printEngine.Beleg.Handle);
            else
                command.AppendInParameter("BelID", typeof(int), 0);
            // A split without position info is stored with BelPosID 0 rather than being skipped.
            if (zkSplitItem.ParentPosInfo != null)
                command.AppendInParameter("BelPosID", typeof(int), zkSplitItem.ParentPosInfo.PosHandle);
            else
                command.AppendInParameter("BelPosID", typeof(int), 0);
            command.AppendInParameter("ZusatzkostenID", typeof(int), parentItem.Id);
            command.AppendInParameter("SplitID", typeof(int), zkSplitItem.Id);
            command.AppendInParameter("Faktor", typeof(double), zkSplitItem.Faktor);
            command.AppendInParameter("BetragEW", typeof(decimal), zkSplitItem.BetragEW);
            command.AppendInParameter("UmlageBasis", typeof(decimal), zkSplitItem.UmlageBasis);
            command.AppendInParameter("UmlageBasisME", typeof(string), zkSplitItem.UmlageBasisME);
            command.AppendInParameter("Wkz", typeof(string), printEngine.Mandant.WaehrungsManager.GetEigenwaehrung(-1).Wkz);
            // Both branches bind the same four parameters, so the parameter set always matches the
            // template. Without position info the text columns get empty strings and
            // RahmenvertragId gets 0; for example, a split not tied to a position prints with a
            // blank Position.
            if (zkSplitItem.ParentPosInfo != null)
            {                
                command.AppendInParameter("Position", typeof(string), zkSplitItem.ParentPosInfo.Position);
                command.AppendInParameter("Artikelnummer", typeof(string), zkSplitItem.ParentPosInfo.Artikelnummer);
                command.AppendInParameter("ArtikelBezeichnung1", typeof(string), zkSplitItem.ParentPosInfo.Bezeichnung1);
                // The contract handle comes from the split item itself, not from the position
                // info, though it is bound only when position info exists.
                command.AppendInParameter("RahmenvertragId", typeof(int), zkSplitItem.RahmenvertragsHandle);
            }
            else
            {
                command.AppendInParameter("Position", typeof(string), string.Empty);
                command.AppendInParameter("Artikelnummer", typeof(string), string.Empty);
                command.AppendInParameter("ArtikelBezeichnung1", typeof(string), string.Empty);
                command.AppendInParameter("RahmenvertragId", typeof(int), 0);
            }
        }
    }
}
