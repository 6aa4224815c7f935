/*
 * Specialises the print engine for printing a Beleg that can be tied to an info print, identified
 * by an id and a date. Each table name passed in is first turned into an EK or VK variant of a
 * temporary-table or print-data-source name, chosen by the Beleg's Erfassungsart, and then handed
 * to the base helpers. Row checks and deletes are narrowed to the connection and the info print.
 * AddMainDataSet only queues an insert. The insert runs on the next ExecuteCommandList call, which
 * flushes that queue before running the commands passed in.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using static belnetor.OfficeLine.Integration.abaEnum;
using static belnetor.OfficeLine.Integration.Print.abaEnum;

namespace belnetor.OfficeLine.Integration.Print
{
    public class PrintEngineBelegAbf : PrintEngineBase
    {
        private int _infodruckID;
        private DateTime _infodruckDatum;
        private Beleg _beleg;
        private BelegPosition _belegPosition;
        private List<IGenericCommand> _commandList;

        public int InfodruckID
        {
            get { return _infodruckID; }
        }
        public DateTime InfodruckDatum
        {
            get { return _infodruckDatum; }
        }

        public Beleg Beleg
        {
            get { return _beleg; }
        }


        public BelegPosition BelegPosition
        {
            get { return _belegPosition; }
        }

        public PrintEngineBelegAbf(Mandant man, int infodruckId, DateTime infodruckDatum, int currentTableItemIndex, bool prepareInfoDruck, List<string> usedSubDataSources)
        {
            _commandList = new List<IGenericCommand>();
            // New must run before SetDruckModus, because SetDruckModus's argument is read through
            // the Mandant property that New sets.
            New(man, currentTableItemIndex, prepareInfoDruck, usedSubDataSources);
            _infodruckID = infodruckId;
            _infodruckDatum = infodruckDatum;
            _commandList = new List<IGenericCommand>();
            // The print mode is read from a mandant property value, converted to a short and cast
            // to DruckModusAbf.
            SetDruckModus((DruckModusAbf)ConversionHelper.ToInt16(this.Mandant.PropertyManager.GetValue(40029)));
        }

        public PrintEngineBelegAbf(Mandant man, int infodruckId, DateTime infodruckDatum, int currentTableItemIndex, bool prepareInfoDruck, List<string> usedSubDataSources, Beleg beleg) :
                  this(man, infodruckId, infodruckDatum, currentTableItemIndex, prepareInfoDruck, usedSubDataSources)
        {
            // DataSourceNameEkVk reads Beleg.Erfassungsart, so the name-building methods need a
            // Beleg supplied by this overload or the position overload.
            _beleg = beleg;
        }

        public PrintEngineBelegAbf(Mandant man, int infodruckId, DateTime infodruckDatum, int currentTableItemIndex, bool prepareInfoDruck, List<string> usedSubDataSources, BelegPosition belegPosition) :
                  this(man, infodruckId, infodruckDatum, currentTableItemIndex, prepareInfoDruck, usedSubDataSources)
        {
            _belegPosition = belegPosition;
            // The Beleg is taken from the position's parent, so both properties refer to the same
            // document.
            _beleg = belegPosition.Parent;
        }

        public new bool RowExists(string tableName, string clause)
        {
            StringBuilder c = new StringBuilder();
            // The connection, info print id and info print date filters always apply; the caller's
            // clause can only narrow them further.
            c.AppendFormat(" ConnID = {0} AND InfodruckID = {1} AND InfodruckDatum = {2}",
                            ConnectionID, _infodruckID, DateTimeHelper.DateToSqlServer(_infodruckDatum));

            // The clause must not be null, because its Length is read; pass an empty string for no
            // extra filter.
            if (clause.Length > 0)
                c.AppendFormat(" AND {0}", clause);
            // Checked against the temporary-table name: 'Pos' on an Erfassungsart 4100 Beleg
            // becomes the temp prefix followed by 'PosEK'.
            return base.RowExists(DataSourceNameEkVk(tableName, DataSourceModus.TemporaereTabelle), c.ToString());
        }

        public new bool PrintTableExists(string tableName)
        {
            // The resolved EK/VK temporary-table name is what the base cache stores.
            return base.PrintTableExists(DataSourceNameEkVk(tableName, DataSourceModus.TemporaereTabelle));
        }

        public new bool PrintTableFieldExists(string tableName, string fieldName)
        {
            return base.PrintTableFieldExists(DataSourceNameEkVk(tableName, DataSourceModus.TemporaereTabelle), fieldName);
        }

        public new void ClearPrintTableData(string tableName)
        {
            StringBuilder clause = new StringBuilder();

            // When preparing an info print, this deletes rows of earlier info prints regardless of
            // connection. These are rows with InfodruckID above 0 and a date before this engine's
            // InfodruckDatum. CONVERT style 104 is the dd.mm.yyyy format.
            if (PrepareInfoDruck)
                clause.AppendFormat("InfodruckID > 0 AND InfodruckDatum < CONVERT(DATETIME,'{0}', 104)", InfodruckDatum.ToString("dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture));
            else
                clause.AppendFormat("ConnID = {0}", ConnectionID);

            ClearPrintTableData(DataSourceNameEkVk(tableName, DataSourceModus.TemporaereTabelle), clause.ToString());
        }

        public string DataSourceNameEkVk(string datasource, DataSourceModus dataSourceModus)
        {
            // Erfassungsart 4100 gives the suffix EK and any other value gives VK. The prefix
            // depends only on dataSourceModus.
            return string.Format("{0}{1}{2}",
                dataSourceModus == DataSourceModus.TemporaereTabelle ?
                                   PrintConstants.DataSourcesPraefixTempTable :
                                   PrintConstants.DataSourcesPraefixPrintDataSource,
                datasource, ((int)Beleg.Erfassungsart == 4100) ? "EK" : "VK");
        }

        public bool PrintByReportEngine()
        {
            // Auto and ReportEngine_All return true. ReportEngine_EK returns false only for
            // Erfassungsart 4000, and ReportEngine_VK only for 4100. ReportEngine_KD always
            // returns false. Any other mode, or an EK/VK mode with a different Erfassungsart,
            // falls through to true.
            switch (DruckModus)
            {
                case DruckModusAbf.Auto:
                    return true;
                case DruckModusAbf.ReportEngine_EK:
                    if ((int)Beleg.Erfassungsart == 4000)
                        return false;
                    break;
                case DruckModusAbf.ReportEngine_VK:
                    if ((int)Beleg.Erfassungsart == 4100)
                        return false;
                    break;
                case DruckModusAbf.ReportEngine_KD:
                    return false;
                case DruckModusAbf.ReportEngine_All:
                    return true;
            }

            return true;
        }

        public new void ExecuteCommandList(List<IGenericCommand> commandList)
        {
            // Queued commands from AddMainDataSet run first through the base loop, which logs and
            // skips failures. The queue is then replaced, so those commands are not run a second
            // time.
            base.ExecuteCommandList(_commandList);
            _commandList = new List<IGenericCommand>();

            if (commandList == null)
                return;
            foreach (IGenericCommand cmd in commandList)
            {
                try
                {
                    Tools.TraceLog().Information(string.Format(Properties.Resources.TraceLogPrintExecuteCommand, cmd.DynamicSql));
                    cmd.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Tools.TraceLog().Error(ex.Message);
                    // Unlike the queued commands, a failure here is logged and rethrown, so the
                    // rest of the list is not run.
                    throw;
                }
            }
        }

        public void AddUseDatasources(string dataSource)
        {
            // Stored under the print-data-source name, not the temporary-table name, and added
            // only once.
            var ds = DataSourceNameEkVk(dataSource, DataSourceModus.PrintDataSource);

            if (UsedSubDataSources.Contains(ds))
                return;

            UsedSubDataSources.Add(ds);
        }

        public void UpdatePrintTableData(string tableName)
        {
            var commandText = new StringBuilder();
            // Rows written while preparing an info print carry ConnID 0; this update moves the
            // rows of this InfodruckId to the current connection. ConnID only changes when the
            // engine was built with prepareInfoDruck false, because otherwise ConnectionID is 0 as
            // well.
            commandText.AppendFormat("UPDATE {0}", DataSourceNameEkVk(tableName, DataSourceModus.TemporaereTabelle));
            commandText.Append(" SET ConnID = @ConnID");
            commandText.Append(" WHERE ConnID = 0");
            commandText.Append("  AND InfodruckId = @InfodruckId");

            IGenericCommand cmd = Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString(), true);
            cmd.AppendInParameter("ConnID", Type.GetType("Int32"), ConnectionID);
            cmd.AppendInParameter("InfodruckId", Type.GetType("Int32"), InfodruckID);

            try
            {
                Tools.TraceLog().Information(string.Format(Properties.Resources.TraceLogPrintTablesForInfodruck, tableName));
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                Tools.TraceLog().Error(ex.Message);
                // Rethrown after logging, so the caller sees the failure.
                throw;
            }
        }

        public void AddMainDataSet()
        {
            StringBuilder commandText = new StringBuilder();
            // The IF NOT EXISTS guard means repeated calls with the same connection, ID, info
            // print id and date insert only one main row.
            commandText.Append("IF NOT EXISTS (SELECT 1 FROM tELBELORPrintMain WHERE ConnID = @ConnID AND ID = @ID AND InfodruckId = @InfodruckId AND InfodruckDatum = @InfodruckDatum)");
            commandText.Append(" BEGIN");
            commandText.Append(" INSERT INTO tELBELORPrintMain");
            commandText.Append(" (");
            commandText.Append("  ConnID");
            commandText.Append(", ID");
            commandText.Append(", InfodruckId");
            commandText.Append(", InfodruckDatum");
            commandText.Append(", PrintPosType");
            commandText.Append(" )");
            commandText.Append(" VALUES");
            commandText.Append(" (");
            commandText.Append("  @ConnID");
            commandText.Append(", @ID");
            commandText.Append(", @InfodruckId");
            commandText.Append(", @InfodruckDatum");
            commandText.Append(", 0");
            commandText.Append(" )");
            commandText.Append(" END");

            IGenericCommand cmd = Mandant.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString(), true);
            cmd.AppendInParameter("ConnID", Type.GetType("Int32"), this.ConnectionID);
            // The main row's ID is the table item index given to New, and PrintPosType is fixed at
            // 0.
            cmd.AppendInParameter("ID", Type.GetType("Int32"), currentTableItemIndex);
            cmd.AppendInParameter("InfodruckId", Type.GetType("Int32"), this.InfodruckID);
            cmd.AppendInParameter("InfodruckDatum", Type.GetType("Date"), this.InfodruckDatum);

            Tools.TraceLog().Information($"AddMainDataSet: {cmd.DynamicSql}", "belnetor.OfficeLine.Integration.Print.PrintFunctionsAbf.ExportToFile");

            // Only queued here; nothing is written until ExecuteCommandList is called.
            _commandList.Add(cmd);
        }
    }
}
