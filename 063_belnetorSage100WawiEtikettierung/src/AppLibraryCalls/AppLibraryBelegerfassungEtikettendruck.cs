/*
 * Runs label printing for a sales document when an app-library call arrives, choosing the routine
 * by the call's function name. Execute dispatches to two routines and turns any exception into the
 * returned text, so an empty return means success. The entry-time routine rebuilds the document
 * from the data container and loads label configurations for delivery-note mode. It lets a
 * document-specific selection override the first configuration's report and printer, then reads
 * the print-job ids from the document properties. The other routine reads the ids straight from
 * the data fields. Both give them to BelegerfassungEtikettendruckManager.Print and report the
 * outcome to the calling macro through MacroTempVars["_Canceled"].
 */
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.AppLibraryCalls {
    using System;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared.Licensing;
    using Renlarex.Core.Data;
    using System.Collections.Generic;
    using Renlarex.OfficeLine.Wawi.Tools;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using Renlarex.Core.Xml;
    using Renlarex.Shared.RealTimeData.Common.Proxy;
    using Renlarex.OfficeLine.Engine.Data;
    using System.Data;
    using Renlarex.OfficeLine.Wawi.BelegDatenEngine;
    using Renlarex.OfficeLine.Wawi.BelegDatenEngine.Proxy;
    using System.Linq;
    using System.Data.SqlTypes;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared.RealTimeData;
    using Renlarex.Shared.RealTimeData.Common.Enumerations;
    using Renlarex.Shared.RealTimeData.Core.DataParameters;
    using Renlarex.Shared.RealTimeData.Core.DataStructures;
    using Renlarex.Shared.RealTimeData.Common.Utilities;
    using Renlarex.Shared.RealTimeData.Common.Utilities.Providers;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Shared.RealTimeData.Common.Interfaces;
    using Renlarex.Shared.RealTimeData.Common.Proxies;
    using Renlarex.Core.LookupBuilder;
    using Renlarex.OfficeLine.Data.ObjectPersistence;
    using System.Collections.Generic;
    using System.Linq;
    using Microsoft.CSharp;
    using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
    using Renlarex.OfficeLine.Wawi.BelegDatenEngine.BdeEnums;
    using Renlarex.OfficeLine.Data.Structures.Main;
    using Renlarex.OfficeLine.Shared.Tools;
    using belnetor.Shared.Data;
    using belnetor.Sage100.Wawi.Etikettierung.Data;
    using belnetor.Sage100.Wawi.Etikettierung.Entities;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Integration.Print;
    using belnetor.Sage100.Integration;
    using Renlarex.Shared.RealTimeData.Common.Utilities.Providers.Interfaces;

    public class AppLibraryBelegerfassungEtikettendruck : AppLibraryExecuteBase {
        /// <summary>
        /// Used only as the prefix of the BEGIN trace lines, so log entries can be told apart by
        /// class.
        /// </summary>
        readonly string Name = "AppLibraryBelegerfassungEtikettendruck";

        /// <summary>
        /// An unknown function name falls through and returns an empty string, the same as success.
        /// Exceptions that the routines log and rethrow end here and become the returned message.
        /// </summary>
        protected override string Execute() {
            try {
                switch (this.FunctionName) {
                    case "BelegerfassungEtikettendruckPrintErfassung":
                        BelegerfassungEtikettendruckPrintErfassung();
                        break;
                    case "BelegerfassungEtikettendruckPrint":
                        BelegerfassungEtikettendruckPrint();
                        break;
                }
                return string.Empty;
            } catch (Exception ex) {
                return ex.Message;
            }
        }

        private void BelegerfassungEtikettendruckPrintErfassung() {
            TraceLogger.LogVerbose($"BEGIN {this.Name} BelegerfassungEtikettendruckPrintErfassung");
            try {
                var canceled = false;
                var IntegrationEtikettierungDruckJobConnId = 0;
                var IntegrationEtikettierungDruckJobId = 0;
                var configurations = new List<EtikettConfig>();

                #region

                var manager = new BelegerfassungEtikettendruckManager(Mandant);

                // Automatic printing is on only when this client property converts to 2; any other
                // value gives false.
                var autoPrint = (Mandant.PropertyManager.GetValue(250200304).ToInt32() == 2);

                var erfassungsart = (Erfassungsart)this.Data.GetValue<int>("Erfassungsart");
                var belegErfassung = new Beleg(this.Mandant, erfassungsart);
                // The document is rebuilt from the incoming data container with the current time,
                // and its Erfassungsart drives the mode choice below.
                var beleg = BelegHandler.FromDataContainer(this.Mandant, DateTime.Now, Data);

                // Example: an Erfassungsart of 4000 selects LieferscheineDirekt; any other value,
                // such as 4100, selects Lieferscheine.
                var mode = (int)beleg.Erfassungsart == 4000 ? EtikettModes.LieferscheineDirekt : EtikettModes.Lieferscheine;
                // Configurations are read inside the client's current connection and transaction,
                // filtered by client id, user name, mode and the LieferscheinArtikelblatt label
                // type.
                configurations = EtikettConfigData.Get(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, this.Mandant.Benutzer.Name,
                    mode, EtikettTypen.LieferscheinArtikelblatt).ToList();

                // Only the first match for the document's Kennzeichen and Erfassungsart is used.
                // If nothing matches, selection is null and the null-conditional checks below
                // leave the configurations unchanged.
                var selection = EtikettConfigData.Get(this.Mandant, beleg.Kennzeichen, beleg.Erfassungsart).FirstOrDefault();
                // The override touches only the first configuration. The Count check keeps
                // FirstOrDefault from returning null on an empty list. Report and printer are
                // overridden separately, so a selection with only a printer keeps the configured
                // report.
                if (!string.IsNullOrWhiteSpace(selection?.Report) && configurations.Count > 0)
                    configurations.FirstOrDefault().Report = selection.Report;
                if (!string.IsNullOrWhiteSpace(selection?.Printer) && configurations.Count > 0)
                    configurations.FirstOrDefault().Printer = selection.Printer;

                #endregion

                //Daten aus der Integration
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckConnId"))
                    IntegrationEtikettierungDruckJobConnId = beleg.GarritixProperties.IntegerValues["belnetorEtikettendruckConnId"];
                // Both ids start at 0, so a property that is missing from the document counts the
                // same as an invalid id.
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckDruckjobId"))
                    IntegrationEtikettierungDruckJobId = beleg.GarritixProperties.IntegerValues["belnetorEtikettendruckDruckjobId"];

                // A non-positive connection or job id cancels before any configuration is tried.
                if (IntegrationEtikettierungDruckJobConnId <= 0)
                    canceled = true;
                if (IntegrationEtikettierungDruckJobId <= 0)
                    canceled = true;

                // Once canceled is true it stays true, so every later configuration is skipped.
                // Example: with three configurations where the second has no printer, the first
                // prints, the second and third do not, and _Canceled ends up true. A false result
                // from manager.Print stops the rest in the same way. With no configurations and
                // valid ids, nothing is printed and _Canceled stays false.
                foreach (var etikettConfig in configurations) {
                    if (string.IsNullOrWhiteSpace(etikettConfig.Printer))
                        canceled = true;
                    if (string.IsNullOrWhiteSpace(etikettConfig.Report))
                        canceled = true;

                    if(!canceled)
                        canceled = !manager.Print(IntegrationEtikettierungDruckJobConnId, IntegrationEtikettierungDruckJobId, etikettConfig.Printer, etikettConfig.Report, autoPrint);
                }

                // The calling macro reads this flag to learn whether printing went through.
                this.MacroTempVars["_Canceled"] = canceled;
            } catch (Exception ex) {
                // The exception is logged here, then rethrown so that Execute returns its message
                // to the caller.
                TraceLogger.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Print routine driven by explicit ConnId and DruckjobId fields in the data container
        /// rather than by document properties, with automatic printing off.
        /// </summary>
        private void BelegerfassungEtikettendruckPrint() {
            TraceLogger.LogVerbose($"BEGIN {this.Name} BelegerfassungEtikettendruckPrint");
            try {
                var canceled = false;
                var IntegrationEtikettierungDruckJobConnId = 0;
                var IntegrationEtikettierungDruckJobId = 0;
                var report = string.Empty;
                var printer = string.Empty;
                var autoPrint = false;
                var manager = new BelegerfassungEtikettendruckManager(Mandant);

                // A field that is absent leaves its id at 0, which the checks below treat as a
                // cancel.
                if (this.Data.ContainsField("ConnId"))
                    IntegrationEtikettierungDruckJobConnId = this.Data["ConnId"].ToInt32();
                if (this.Data.ContainsField("DruckjobId"))
                    IntegrationEtikettierungDruckJobId = this.Data["DruckjobId"].ToInt32();

                if (IntegrationEtikettierungDruckJobConnId <= 0)
                    canceled = true;
                if (IntegrationEtikettierungDruckJobId <= 0)
                    canceled = true;
                if (string.IsNullOrWhiteSpace(report))
                    canceled = true;
                if (string.IsNullOrWhiteSpace(printer))
                    canceled = true;

                if (!canceled)
                    canceled = !manager.Print(IntegrationEtikettierungDruckJobConnId, IntegrationEtikettierungDruckJobId, printer, report, autoPrint);

                // The outcome goes to the macro through the same _Canceled variable as in the
                // entry-time routine.
                this.MacroTempVars["_Canceled"] = canceled;
            } catch (Exception ex) {
                TraceLogger.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Prints one copy of a report for a single key, without preview, and returns the print
        /// engine's success flag.
        /// </summary>
        bool Print(string kto, string kostenstelle, string kostentraeger, string bearbeitungsart, string bericht, string drucker) {
            try {
                NamedParameters namedParameters = new NamedParameters();
                // Setting both ends of the key range to kto narrows the report to exactly that
                // key. The group range below is left empty.
                namedParameters.Add(new NamedParameter() { Name = "rpKeyVon", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = kto });
                namedParameters.Add(new NamedParameter() { Name = "rpKeyBis", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = kto });
                namedParameters.Add(new NamedParameter() { Name = "rpKeyGroupVon", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = string.Empty });
                namedParameters.Add(new NamedParameter() { Name = "rpKeyGroupBis", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = string.Empty });
                namedParameters.Add(new NamedParameter() { Name = "rpBearbeitungsart", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = bearbeitungsart });
                namedParameters.Add(new NamedParameter() { Name = "rpKostenstelle", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = kostenstelle });
                namedParameters.Add(new NamedParameter() { Name = "rpKostentraeger", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = kostentraeger });
                namedParameters.Add(new NamedParameter() { Name = "rpAbweichendePostanschrift", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = 0.ToString() });
                namedParameters.Add(new NamedParameter() { Name = "rpAbweichendeLieferanschrift", DataType = DataTypeSimple.DoParameter_TypeCharacter, Value = 0.ToString() });
                // rpAnzahl is the only integer-typed parameter; its value is still passed as the
                // string "1".
                namedParameters.Add(new NamedParameter() { Name = "rpAnzahl", DataType = DataTypeSimple.DoParameter_TypeInt, Value = "1" });

                var namedData = namedParameters;

                var drucKonfig = new DruckConfig {
                    Preview = false,
                    Quantity = 1,
                    Report = bericht,
                    Printer = drucker
                };

                var printEngine = new PrintEngine();

                // The "Abf" argument is handed to PrintReport unchanged, together with the client,
                // the print configuration and the named parameters.
                var success = printEngine.PrintReport(Mandant, drucKonfig, namedData, "Abf");

                return success;
            } catch (Exception ex) {
                throw ex;
            }
        }
    }
}
