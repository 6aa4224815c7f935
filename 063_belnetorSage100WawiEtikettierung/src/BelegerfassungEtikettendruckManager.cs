/*
 * Reads, saves, groups and prints label print jobs stored for a Mandant, each identified by a
 * connection id and a print job id. GetItem builds on GetTemplate and turns every stored label
 * line into a position item with a Base64-encoded key and a time-based version stamp. Save reads
 * the same lines again and writes back only the label counts taken from matching positions.
 * GetItemConfigGrouped adds up counts per report and printer pair. Print either prints a whole job
 * with one report and printer, or, when printing by master data finds several report and printer
 * pairs, prints each line on its own. All database reads and writes use the Mandant's main device
 * connection and its current transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Print;
using belnetor.Sage100.Wawi.Etikettierung.Data;

using db = Renlarex.OfficeLine.Data;
using oe = Renlarex.OfficeLine.Engine;
using os = Renlarex.OfficeLine.Shared;
using dc = Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    #region Manager
    /// <summary>
    /// Manager for BelegerfassungEtikettendruck.
    /// </summary>
    public class BelegerfassungEtikettendruckManager
    {
        /// <summary>
        /// Supplies the main device whose connection and transaction every read and update here
        /// uses, and its Id limits each query to this Mandant.
        /// </summary>
        private readonly oe.Mandant _mandant; // Mandant
        /// <summary>
        /// Created once in the constructor; nothing in this class clears it, so exceptions appended
        /// by GetTemplate and GetItem pile up for the whole lifetime of the manager.
        /// </summary>
        private readonly os.ApplicationStateInfo _errors; // Process error info

        /// <summary>
        /// Returns a list of the errors which occurred during the last call.
        /// </summary>
        public os.ApplicationStateInfo Errors { get { return _errors; } }

        /// <summary>
        /// Manager constructor.
        /// </summary>
        /// <param name="mandant">The passed <see cref="Mandant"/> object.</param>
        public BelegerfassungEtikettendruckManager(oe.Mandant mandant)
        {
            // Set mandant
            _mandant = mandant;
            // Initialize errors
            _errors = new os.ApplicationStateInfo();
        }

        /// <summary>
        /// Creates a brand new <see cref="BelegerfassungEtikettendruckItem"/> object.
        /// </summary>
        /// <returns>An <see cref="BelegerfassungEtikettendruckItem"/> object.</returns>
        public BelegerfassungEtikettendruckItem GetTemplate(string username, int connID, int druckjobID)
        {
            TraceLog.LogVerbose("BEGIN BelegerfassungEtikettendruckManager.GetTemplate");
            // The key is the text connID::druckjobID::username, so 5, 12 and "user1" give
            // "5::12::user1" before Base64 encoding; the same inputs always give the same key,
            // while UuidValue is new on every call and VersionStamp comes from the current local
            // time.
            try
            {

                // Create and setup a new document item
                BelegerfassungEtikettendruckItem template = new BelegerfassungEtikettendruckItem
                {
                    UserName = username,
                    ConnId = connID,
                    DruckjobId = druckjobID,
                    KeyValue = String.Format("{0}::{1}::{2}", connID, druckjobID, username).Base64Encode(),
                    UuidValue = Guid.NewGuid().ToString(),
                    VersionStamp = DateTime.Now.ToDecimal().ToString().Base64Encode()
                };
                // The template has no positions yet; GetItem fills them from the database.
                return (template);
            }
            catch (Exception ex)
            {
                // The exception is traced, recorded in Errors so the caller can inspect it, and
                // then rethrown.
                TraceLog.LogError("Fehler in BelegerfassungEtikettendruckManager.GetTemplate");
                TraceLog.LogException(ex);
                _errors.AppendException(ex);
                throw (ex);
            }
            finally
            {
                // Runs on success and on failure, so each BEGIN trace entry gets a matching END
                // entry.
                TraceLog.LogVerbose("END BelegerfassungEtikettendruckManager.GetTemplate");
            }
        }

        /// <summary>
        /// Gets a specific <see cref="BelegerfassungEtikettendruckItem"/> object.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <param name="connID">The conn-ID.</param>
        /// <param name="druckjobID">The druckjob-ID.</param>
        /// <returns></returns>
        public BelegerfassungEtikettendruckItem GetItem(string username, int connID, int druckjobID)
        {
            TraceLog.LogVerbose("BEGIN BelegerfassungEtikettendruckManager.GetItem");
            try
            {
                // Starting from the template sets the user, ids, key and uuid; if GetTemplate
                // throws, the exception is appended to Errors twice, once by its own catch and
                // once by the catch below.
                BelegerfassungEtikettendruckItem item = GetTemplate(username, connID, druckjobID);
                // Reads the stored label lines for this connection and print job within the
                // Mandant, inside the main device's current transaction.
                List<Entities.DruckArtikelItem> druckEtikettenList = EtikettenDruckData.GetEtikettenList(GenericDeviceDapper.RealConnection(_mandant.MainDevice), GenericDeviceDapper.RealTransaction(_mandant.MainDevice), connID, druckjobID, _mandant.Id);
                // Set positions
                foreach (Entities.DruckArtikelItem etikett in druckEtikettenList)
                {
                    // A null Verfallsdatum or AnzahlEtiketten becomes the default value of its
                    // type through GetValueOrDefault, so a missing label count shows as 0.
                    BelegerfassungEtikettendruckPositionItem posItem = new BelegerfassungEtikettendruckPositionItem
                    {
                        DruckjobSubId = etikett.ID,
                        PosNummer = etikett.DruckEtikettDetails.Position,
                        Artikelnummer = etikett.Artikelnummer,
                        AuspraegungId = etikett.AuspraegungId,
                        Matchcode = etikett.Matchcode,
                        Menge = etikett.DruckEtikettDetails.Menge,
                        Mengeneinheit = etikett.DruckEtikettDetails.Mengeneinheit,
                        Mengenart = etikett.DruckEtikettDetails.Mengenart,
                        AuspraegungText = etikett.VariantenText,
                        ChargeSerienNr = etikett.ChargeSeriennummer,
                        ChargeSerienNrModus = etikett.ChargeSeriennummerModus,
                        ChargeSerienNrModusText = etikett.ChargeSeriennummerModusText,
                        Verfallsdatum = etikett.Verfallsdatum.GetValueOrDefault(),
                        Standardanzahl = etikett.Standardanzahl,
                        Faktor = etikett.Faktor,
                        Anzahl = etikett.AnzahlEtiketten.GetValueOrDefault(),
                        Bericht = etikett.BerichtName,
                        Drucker = etikett.DruckerName
                    };
                    // The position key joins PosNummer, Artikelnummer, AuspraegungId and
                    // ChargeSerienNr, so position 1, article "A100", variant 0 and batch "C7" give
                    // "1::A100::0::C7" before encoding; two lines with the same four values share
                    // a key, and Save matches on DruckjobSubId, not on this key.
                    posItem.KeyValue = string.Format("{0}::{1}::{2}::{3}", posItem.PosNummer, posItem.Artikelnummer, posItem.AuspraegungId, posItem.ChargeSerienNr).Base64Encode();
                    posItem.VersionStamp = DateTime.Now.ToDecimal().ToString().Base64Encode();

                    item.BelegerfassungEtikettendruckPositionen.Add(posItem);
                }

                // The key is the same as the template's, but UuidValue and VersionStamp are
                // replaced with fresh values taken after all positions were built.
                item.KeyValue = String.Format("{0}::{1}::{2}", connID, druckjobID, username).Base64Encode();
                item.UuidValue = Guid.NewGuid().ToString();
                item.VersionStamp = DateTime.Now.ToDecimal().ToString().Base64Encode();

                return (item);
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler in BelegerfassungEtikettendruckManager.GetItem");
                TraceLog.LogException(ex);
                _errors.AppendException(ex);
                throw (ex);
            }
            finally
            {
                TraceLog.LogVerbose("END BelegerfassungEtikettendruckManager.GetItem");
            }
        }

        /// <summary>
        /// Takes nothing from the positions but Anzahl: it rereads the stored lines, changes only
        /// their counts and writes them back, and it returns the same item it was given, unchanged.
        /// With no try/catch here, failures are not appended to Errors.
        /// </summary>
        public BelegerfassungEtikettendruckItem Save(BelegerfassungEtikettendruckItem item)
        {

            // zunächt wird alles geholt, was geholt werden muss - so ist die API später flexibel
            List<Entities.DruckArtikelItem> druckEtikettenList = EtikettenDruckData.GetEtikettenList(GenericDeviceDapper.RealConnection(_mandant.MainDevice), GenericDeviceDapper.RealTransaction(_mandant.MainDevice), item.ConnId, item.DruckjobId, _mandant.Id);
            foreach (Entities.DruckArtikelItem etikett in druckEtikettenList)
            {
                // Each stored line takes the count from the position with the same DruckjobSubId.
                // A stored line with no matching position keeps its stored count.
                var position = item.BelegerfassungEtikettendruckPositionen.FirstOrDefault(p => p.DruckjobSubId == etikett.ID);
                if (position != null)
                    etikett.AnzahlEtiketten = position.Anzahl;
            }
            // Every fetched line goes to Update, including lines whose count stayed the same.
            EtikettenDruckData.Update(GenericDeviceDapper.RealConnection(_mandant.MainDevice), GenericDeviceDapper.RealTransaction(_mandant.MainDevice), item.ConnId, _mandant.Id, druckEtikettenList);
            return (item);
        }
        /// <summary>
        /// Merges the positions into one entry per Bericht and Drucker pair with the summed Anzahl,
        /// in order of first appearance; positions (R1, P1, 2), (R1, P1, 3) and (R2, P1, 1) become
        /// (R1, P1, 5) and (R2, P1, 1).
        /// </summary>
        public BelegerfassungEtikettendruckItem GetItemConfigGrouped(BelegerfassungEtikettendruckItem item)
        {
            DataContainerSet<BelegerfassungEtikettendruckPositionItem> listGrouped;

            try
            {
                listGrouped = new DataContainerSet<BelegerfassungEtikettendruckPositionItem>();
                // positionen
                foreach (var posItem in item.BelegerfassungEtikettendruckPositionen)
                {
                    // Both names are compared with case-sensitive string equality, and two null
                    // names count as equal, so they land in the same group.
                    if (!listGrouped.Any(p => p.Bericht == posItem.Bericht && p.Drucker == posItem.Drucker))
                        listGrouped.Add(new BelegerfassungEtikettendruckPositionItem()
                        {
                            Bericht = posItem.Bericht,
                            Drucker = posItem.Drucker,
                            Anzahl = posItem.Anzahl
                        });
                    else
                        listGrouped.FirstOrDefault(p => p.Bericht == posItem.Bericht && p.Drucker == posItem.Drucker).Anzahl += posItem.Anzahl;
                }
                // Replaces whatever config list the item held before.
                item.BelegerfassungEtikettendruckPositionenConfig = listGrouped;
                int index = -1;
                // The prefix increment numbers the groups 0, 1, 2 and so on in list order; these
                // numbers are list positions, not the stored DruckjobSubId values of the lines.
                item.BelegerfassungEtikettendruckPositionenConfig.ForEach(p => p.DruckjobSubId = ++index);
                return (item);
            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }
        /// <summary>
        /// Druckt den angegebenen druckjob 
        /// </summary>
        /// <param name="connId"></param>
        /// <param name="druckjobId"></param>
        /// <param name="drucker"></param>
        /// <param name="bericht"></param>
        /// <param name="printByStammdaten"></param>
        public bool Print(int connId, int druckjobId, string drucker, string bericht, bool printByStammdaten)
        {
            // Stays false when connId is zero or negative, and then nothing is read or printed.
            bool status = false;
            try
            {
                if (connId > 0)
                {
                    // Without master-data printing, the whole job goes to the printer and report
                    // given by the caller.
                    if (!printByStammdaten)
                    {
                        status = PrintDruckjob(connId, druckjobId, drucker, bericht);
                    }
                    else // Druck nach Stammdaten
                    {
                        List<int> anzBerichtDrucker = new List<int>();
                        List<Entities.DruckArtikelItem> druckEtikettenList = EtikettenDruckData.GetEtikettenList(GenericDeviceDapper.RealConnection(_mandant.MainDevice), GenericDeviceDapper.RealTransaction(_mandant.MainDevice), connId, druckjobId, _mandant.Id);
                        // Each line is reduced to the XOR of its report and printer name hashes so
                        // that distinct pairs can be counted; every line needs non-null names
                        // here, because a null name throws, and Print rethrows that exception.
                        druckEtikettenList.ForEach(p => anzBerichtDrucker.Add(p.BerichtName.GetHashCode() ^ p.DruckerName.GetHashCode()));
                        // With exactly one pair, the whole job is printed in one call, using the
                        // caller's drucker and bericht rather than the names stored on the lines;
                        // an empty list yields no distinct values and falls through to false.
                        if (anzBerichtDrucker.Distinct().Count() == 1)
                        {
                            // Druckjob komplett drucken
                            status = PrintDruckjob(connId, druckjobId, drucker, bericht);
                        }
                        else if (anzBerichtDrucker.Distinct().Count() > 1)
                        {
                            // Jede Druckzeile einzeln drucken
                            status = PrintDruckjobEinzel(druckEtikettenList);
                        }
                        else
                            status = false;
                    }
                }
            }
            catch (Exception ex)
            {
                throw (ex);
            }
            return status;
        }

        /// <summary>
        /// Druckt den Etikettendruck nach den angebenenen Parametern.
        /// </summary>
        /// <param name="connId"></param>
        /// <param name="druckjobId"></param>
        /// <param name="drucker"></param>
        /// <param name="bericht"></param>
        /// <returns></returns>
        private bool PrintDruckjob(int connId, int druckjobId, string drucker, string bericht)
        {
            try
            {
                // The report gets the job id and the connection id as Int parameters passed as
                // strings, so it covers every line of the job.
                NamedParameters skParams = new NamedParameters();
                skParams.Add(new NamedParameter() { Name = "rpDruckjobId", DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int, Value = druckjobId.ToString() });
                skParams.Add(new NamedParameter() { Name = "rpConnId", DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int, Value = connId.ToString() });

                // Prints without preview and with a quantity of one, on the report and printer
                // given by the caller.
                DruckConfig druckConfig = new DruckConfig
                {
                    Preview = false,
                    Quantity = 1,
                    Report = bericht,
                    Printer = drucker
                };
                PrintEngine dObject = new PrintEngine();
                // Returns whatever the print engine reports for this single print call.
                bool status = dObject.PrintReport(_mandant, druckConfig, skParams, "Abf");
                return status;
            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        /// <summary>
        /// Druckt die angegebene Liste. Jeder einzelne Eintrag wird gedruckt!
        /// </summary>
        /// <param name="druckEtikettenList"></param>
        /// <returns></returns>
        private bool PrintDruckjobEinzel(List<Entities.DruckArtikelItem> druckEtikettenList)
        {
            bool status = druckEtikettenList.Count > 0;
            try
            {
                // Each line also passes its own rpDruckjobSubId, so each call prints only that
                // line, with the report and printer stored on it.
                foreach (Entities.DruckArtikelItem etikett in druckEtikettenList)
                {
                    NamedParameters skParams = new NamedParameters();
                    skParams.Add(new NamedParameter() { Name = "rpDruckjobId", DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int, Value = etikett.DruckJobId.ToString() });
                    skParams.Add(new NamedParameter() { Name = "rpDruckjobSubId", DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int, Value = etikett.ID.ToString() });
                    skParams.Add(new NamedParameter() { Name = "rpConnId", DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int, Value = etikett.ConnID.ToString() });

                    DruckConfig druckConfig = new DruckConfig
                    {
                        Preview = false,
                        Quantity = 1,
                        Report = etikett.BerichtName,
                        Printer = etikett.DruckerName
                    };
                    PrintEngine dObject = new PrintEngine();
                    // Every line is printed, and the returned value is true only if all lines
                    // printed. An empty list returns false.
                    status = dObject.PrintReport(_mandant, druckConfig, skParams, "Abf") && status;
                }
                return status;
            }
            catch (Exception ex)
            {
                // An exception on one line ends the loop, so the lines after it are not printed.
                throw (ex);
            }
        }


    }
    #endregion
}
