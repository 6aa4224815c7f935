/*
 * Assigns an EAN number to an article variant when the app-library call
 * ArtikelstammAddNewEanNummer arrives. Article number, variant id and EAN are read from the data
 * container. If the caller supplied an EAN, the next free EAN is taken and moved past the supplied
 * one and past any number already stored for that article, variant and client. The result is
 * inserted into abaArtikelEAN and added as a row to the container's abaArtikelEAN child set.
 * Without a supplied EAN, the next free EAN is only written back into the EANNummer field. An
 * exhausted number range cancels the call, sets macro flags and returns a German dialog message.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.AppLibraryCalls {
    using System;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared.Licensing;
    using Renlarex.Core.Data;
    using Renlarex.OfficeLine.Wawi.Tools;
    using Renlarex.OfficeLine.Wawi.BelegEngine;
    using Renlarex.Core.Xml;
    using Renlarex.Shared.RealTimeData.Common.Proxy;
    using Renlarex.OfficeLine.Engine.Data;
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
    using System.Linq;
    using Microsoft.CSharp;
    using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
    using Renlarex.OfficeLine.Wawi.BelegDatenEngine.BdeEnums;
    using Renlarex.OfficeLine.Data.Structures.Main;
    using Renlarex.OfficeLine.Shared.Tools;
    using Renlarex.Core;
    using belnetor.Sage100.Wawi.Etikettierung.Data;
    using belnetor.Sage100.Integration.Print;
    using Renlarex.Shared.RealTimeData.Common.Utilities.Providers.Interfaces;
    using belnetor.Sage100.Integration.Data;

    public class AppLibraryCallArtikelstammArtikelEAN : AppLibraryExecuteBase {
        /// <summary>
        /// Any other function name returns an empty string. Exceptions, such as long.Parse failing
        /// on a non-numeric EAN, come back as the returned message.
        /// </summary>
        protected override string Execute() {
            try {
                switch (this.FunctionName) {
                    case "ArtikelstammAddNewEanNummer":
                        return ArtikelstammAddNewEanNummer();
                    default:
                        return string.Empty;
                }
            } catch (Exception ex) {
                return ex.Message;
            }
        }

        /// <summary>
        /// Returns an empty string on success, or the dialog message when the EAN number range is
        /// exhausted.
        /// </summary>
        private string ArtikelstammAddNewEanNummer() {

            try {
                bool canceled = false;
                string dialogMessage = string.Empty;
                bool eanNummernkreisIsFull = false;
                string artikelnummer = this.Data["Artikelnummer"].ToString(true);
                int auspraegungId = this.Data["AuspraegungId"].ToInt32();

                string eanNummer = this.Data["EANNummer"].ToString(true);
                string eancomplete = string.Empty;
                
                // The caller-supplied EAN only decides the branch and, if equal, the value to step
                // past; the stored number is always computed here.
                if (!string.IsNullOrWhiteSpace(eanNummer.ToString())) {
                    // chekecn ob die eannummer vorhanden ist
                    #region
                    eancomplete = belnetor.Sage100.Wawi.Etikettierung.EANFunctions.GetNextFreeEAN(this.Mandant);

                    // When the next free EAN equals the one passed in, the digits before the
                    // check digit are advanced by one and the EAN is rebuilt through EANCreateComplete.
                    if (eancomplete == eanNummer) {
                        eancomplete = (long.Parse(eancomplete.Left(eancomplete.Length - 1)) + 1).ToString().PadLeft(eancomplete.Length - 1, '0') + 1.ToString();
                        eancomplete = belnetor.Sage100.Wawi.Etikettierung.EANFunctions.EANCreateComplete(eancomplete);
                    }

                    // The loop runs at least once. It stops only when no row exists for this
                    // client, article, variant and candidate EAN.
                    var dovereinmal = true;

                    while (dovereinmal) {
                        // Values are embedded as SQL literals; the client id and variant id are
                        // numeric. The READUNCOMMITTED hint also counts rows from uncommitted
                        // transactions as taken.
                        var where = string.Format("Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2} AND EANNummer = {3}", this.Mandant.Id, artikelnummer.ToSqlString(), auspraegungId, eancomplete.ToSqlString());
                        dovereinmal = this.Mandant.MainDevice.GenericConnection.Lookup.RowExists("EANNummer", "abaArtikelEAN WITH(READUNCOMMITTED)", where);
                        if (dovereinmal) {
                            // Example: for "0000000000019" the left twelve digits "000000000001"
                            // parse to 1. Adding 1 gives 2, which is padded back to
                            // "000000000002", and a trailing "1" is appended before
                            // EANCreateComplete. PadLeft keeps the leading zeros and the original
                            // length.
                            eancomplete = (long.Parse(eancomplete.Left(eancomplete.Length - 1)) + 1).ToString().PadLeft(eancomplete.Length - 1, '0') + 1.ToString();
                            eancomplete = belnetor.Sage100.Wawi.Etikettierung.EANFunctions.EANCreateComplete(eancomplete);
                        }
                    }
                    #endregion
                } else {
                    // With no supplied EAN, the next free EAN is used without the existence loop
                    // above.
                    eancomplete = belnetor.Sage100.Wawi.Etikettierung.EANFunctions.GetNextFreeEAN(this.Mandant);
                }

                // The range check applies to the result of either branch. A full range clears the
                // EAN so that nothing is inserted or filled.
                if (belnetor.Sage100.Wawi.Etikettierung.EANFunctions.EANNummernkreisIsFull(eancomplete)) {
                    eanNummernkreisIsFull = true;
                    eancomplete = string.Empty;
                    canceled = true;
                    dialogMessage = "Die max. Anzahl von zu vergebenen EAN-Nummern in diesem Nummernkreis ist erreicht.";
                }

                if (!canceled) {

                    string sqlImsert = string.Empty;

                    // Only a caller-supplied EAN leads to a database insert. Otherwise the
                    // computed value is just handed back through the EANNummer field.
                    if (!string.IsNullOrWhiteSpace(eanNummer.ToString())) {

                        sqlImsert = "INSERT INTO abaArtikelEAN(Mandant,Artikel,AuspraegungId,EANNummer) VALUES(@Mandant, @artikelnummer, @auspraegungId, @eannummer)";

                        // The insert uses named parameters taken from the anonymous object, unlike
                        // the lookup above.
                        this.Mandant.MainDevice.Execute(sqlImsert, new { Mandant = this.Mandant.Id, artikelnummer = artikelnummer, auspraegungId = auspraegungId, eannummer = eancomplete });

                        FillDataContainer(this.Mandant, artikelnummer, auspraegungId, eancomplete);
                    } else {
                        this.Data.Fill("EANNummer", eancomplete);
                    }

                } else {
                    // The macro reads both flags, and the dialog message is returned instead of
                    // the empty success string.
                    this.MacroTempVars["_Canceled"] = canceled; ;
                    this.MacroTempVars["_EANNummernkreisIsFull"] = eanNummernkreisIsFull;
                    return dialogMessage;
                }

                return string.Empty;
            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Reuses the existing abaArtikelEAN child set, or attaches a new empty one, and appends
        /// one row describing the inserted EAN. AcceptChanges is then called on both the set and
        /// the container.
        /// </summary>
        private void FillDataContainer(Mandant mandant, string artikelnummer, int auspraegungId, string eannummer) {
            try {
                DataContainerSet resultSet = new DataContainerSet();

                if (this.Data.ContainsChild("abaArtikelEAN"))
                    resultSet = (DataContainerSet) this.Data.GetChild("abaArtikelEAN");
                else
                    this.Data.SetChild("abaArtikelEAN", resultSet);

                DataContainer resultRow = new DataContainer();
                resultRow.Fill("Mandant", this.Mandant.Id);
                resultRow.Fill("Artikel", artikelnummer);
                resultRow.Fill("AuspraegungId", auspraegungId);
                resultRow.Fill("EANNummer", eannummer);
                resultRow.Fill("Nummer", string.Empty);
                // The version stamp is the Base64 text of the current time converted to a decimal.
                resultRow.VersionStamp = StringExtensions.Base64Encode(ConversionHelper.ToDecimal(DateTime.Now).ToString());
                // The key is the Base64 text of article, variant id and EAN, each encoded
                // separately and joined with semicolons.
                resultRow.KeyValue = StringExtensions.Base64Encode(artikelnummer.ToString()) + ";" + StringExtensions.Base64Encode(auspraegungId.ToString()) + ";" + StringExtensions.Base64Encode(eannummer.ToString());
                // Each call gives the row a fresh GUID.
                resultRow.UuidValue = Guid.NewGuid().ToString();
                resultSet.Fill(resultRow);
                resultSet.AcceptChanges();

                this.Data.FillChild("abaArtikelEAN", resultSet);
                this.Data.AcceptChanges();
            } catch (Exception ex) {
                throw ex;
            }
        }
    }
}
