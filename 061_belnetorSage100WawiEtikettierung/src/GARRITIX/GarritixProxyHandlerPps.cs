/*
 * Moves label-printing data for a production order document (Beleg) between the document's
 * property bag and a DataContainer, and prepares that data before it is moved. Prepare builds an
 * EtikettenDruckManager and, when the property bag already holds both a connection id and a
 * print-job id, runs PrepareFaBeleg. It then turns the manager's labels into position records
 * stored under the positions key and the config key. GroupConfigItems later reduces the positions
 * key to one record per report and printer pair. BelegProxyBelegToContainer and
 * BelegProxyContainerToBeleg mirror each other field by field, and every method logs an exception
 * through TraceLog before rethrowing it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Etikettierung.GARRITIX
{
    /// <summary>
    /// Connector-Implementation
    /// </summary>
    public class GarritixProxyHandlerPps : belnetor.Sage100.RealTimeData.ProxyBase
    {
        #region PRE-PROCESSING

        /// <summary>
        /// Connector-Preprocessing-Method
        /// </summary>
        /// <param name="mandant"> OfficeLine Mandant</param>
        /// <param name="beleg"> Fertigungsauftragsbeleg</param>
        public static void Prepare(Mandant mandant, Beleg beleg)
        {
            try
            {

                // The manager is built in WerkstattCafe mode, and Prepare reads its ConnId,
                // DruckJob and DruckEtiketten further down.
                var manager = new EtikettenDruckManager(mandant, mandant.Benutzer.Name, EtikettModes.WerkstattCafe, true);

                int dJid = 0;
                int connId = 0;
                bool doDruck = true;

                // The mode comes from a Mandant property setting. When it equals
                // BelegerfassungProduktionsberestellung, doDruck is false, so PrepareFaBeleg
                // receives true as its third argument; every other mode passes false.
                EtikettendruckModusPPS modus = (EtikettendruckModusPPS)ConversionHelper.ToInt32(mandant.PropertyManager.GetValue(250200327));
                if (modus == EtikettendruckModusPPS.BelegerfassungProduktionsberestellung)
                    doDruck = false;
                else
                    doDruck = true;

                // Both keys must exist, or PrepareFaBeleg is skipped. In that case the loop below
                // iterates whatever DruckEtiketten the freshly built manager holds.
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungDruckjobId") && beleg.GarritixProperties.ExistParameter("belnetorEtikettierungConnId"))
                {
                    dJid = ConversionHelper.ToInt32(beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"]);
                    connId = ConversionHelper.ToInt32(beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"]);


                    manager.PrepareFaBeleg(mandant, beleg, !doDruck, EtikettModes.WerkstattCafe);
                    //**********schreibe connId und DruckjobId in beleg.polfprop *********
                    if (manager.DruckEtiketten.Any())
                    {
                        // Runs only when at least one label was produced. It replaces the stored
                        // ids with the manager's ConnId and DruckJob.Id and records the current
                        // user. An empty result leaves the earlier ids in the bag.
                        beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"] = manager.ConnId;
                        beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"] = manager.DruckJob.Id;
                        beleg.GarritixProperties.StringValues["belnetorEtikettierungUsername"] = mandant.Benutzer.Name;
                    }
                }


                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionen"))
                    posEtiketten = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] as List<BelegerfassungEtikettendruckPosition>;

                posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                // Each manager label becomes one position record. Its DruckjobSubId is the label's
                // ID, and the nullable Anzahl and Verfallsdatum fall back to their defaults (0 and
                // DateTime.MinValue) through GetValueOrDefault.
                foreach (var item in manager.DruckEtiketten)
                {
                    // füge datensatz hinzu
                    var newItem = new BelegerfassungEtikettendruckPosition
                    {
                        PosNummer = item.DruckEtikettDetails.Position,


                        Artikelnummer = item.Artikelnummer,
                        AuspraegungId = item.AuspraegungId,

                        Matchcode = item.Matchcode,
                        Menge = item.DruckEtikettDetails.Menge,
                        Mengeneinheit = item.DruckEtikettDetails.Mengeneinheit,
                        Mengenart = item.DruckEtikettDetails.Mengenart,
                        ChargeSerienNr = item.ChargeSeriennummer,
                        ChargeSerienNrModus = item.ChargeSeriennummerModus,
                        ChargeSerienNrModusText = "",

                        Faktor = item.Config.Faktor,
                        Anzahl = item.AnzahlEtiketten.GetValueOrDefault(),
                        Standardanzahl = item.Config.Standardanzahl,

                        Drucker = item.DruckerName,
                        Bericht = item.BerichtName,
                        Verfallsdatum = item.Verfallsdatum.GetValueOrDefault(),

                        AuspraegungText = item.VariantenText,
                        DruckjobSubId = item.ID

                    };
                    posEtiketten.Add(newItem);
                }

                // GroupConfigItems reads this key later and replaces its contents with the grouped
                // list.
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] = posEtiketten;

                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionenConfig"] = posEtiketten;
            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown with a bare throw, so the caller still
                // sees the failure with its original stack trace.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// OriginalPos-Vorgänger-Nachfolger-Artikel zusammenfassen, dürfen nur einmalig gedruckt werden
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        public static void GroupConfigItems(Mandant mandant, Beleg beleg)
        {
            try
            {
                // A missing positions key leaves an empty list, so the grouping below produces
                // nothing and an empty list is written back.
                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionen"))
                    posEtiketten = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] as List<BelegerfassungEtikettendruckPosition>;

                List<BelegerfassungEtikettendruckPosition> posEtikettenTemp = new List<BelegerfassungEtikettendruckPosition>();
                // doppelte Einträge löschen (vorg-nachf)
                foreach (var posItem in posEtiketten)
                {
                    // The first record for each Bericht and Drucker pair is kept and later ones
                    // are dropped. For example, positions (R1,P1), (R1,P1) and (R2,P1) reduce to
                    // two records, keeping the first and third in their original order.
                    if (!posEtikettenTemp.Any(p => p.Bericht == posItem.Bericht && p.Drucker == posItem.Drucker))
                        posEtikettenTemp.Add(posItem);
                }

                posEtiketten = posEtikettenTemp;

                //DruckjobsubId durchzählen für zusammengefasste Etiketten, für SaveJobSubInfo muss diese eindeutig sein!
                int index = -1;
                // Renumbers the kept records in list order with consecutive values. Because the
                // labels were merged, their DruckjobSubId values must stay distinct for
                // SaveJobSubInfo.
                posEtiketten.ForEach(p => p.DruckjobSubId = index++);

                // Only the positions key is replaced here; the config key keeps the list written
                // by Prepare.
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] = posEtiketten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Beleg Proxy Langtext

        /// <summary>
        /// Connector-Transfer-Method Beleg <--> Container
        /// </summary>
        /// <param name="beleg">Auftrag</param>
        /// <param name="container">Container</param>
        public void BelegProxyBelegToContainer(Beleg beleg, DataContainer container)
        {
            try
            {

                // Each of the five scalar fields is always written to the container, with 0, an
                // empty string or false as the default when the bag lacks the key. The container
                // therefore carries a complete field set whatever the bag state.
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungConnId"))
                    container.Fill("belnetorEtikettierungConnId", beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"]);
                else
                    container.Fill("belnetorEtikettierungConnId", 0);

                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungDruckjobId"))
                    container.Fill("belnetorEtikettierungDruckjobId", beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"]);
                else
                    container.Fill("belnetorEtikettierungDruckjobId", 0);

                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungUsername"))
                    container.Fill("belnetorEtikettierungUsername", beleg.GarritixProperties.StringValues["belnetorEtikettierungUsername"]);
                else
                    container.Fill("belnetorEtikettierungUsername", string.Empty);

                // The bag stores the cancel flag as a short, and it is converted to the database
                // boolean form for the container.
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungCanceled"))
                    container.Fill("belnetorEtikettierungCanceled", ConversionHelper.ToDBBoolean(beleg.GarritixProperties.ShortValues["belnetorEtikettierungCanceled"]));
                else
                    container.Fill("belnetorEtikettierungCanceled", ConversionHelper.ToDBBoolean(false));

                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungCanceledMessage"))
                    container.Fill("belnetorEtikettierungCanceledMessage", beleg.GarritixProperties.StringValues["belnetorEtikettierungCanceledMessage"]);
                else
                    container.Fill("belnetorEtikettierungCanceledMessage", string.Empty);

                // A missing key leaves an empty list, so SetChild always receives a container set,
                // possibly empty.
                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionen"))
                    posEtiketten = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] as List<BelegerfassungEtikettendruckPosition>;

                container.SetChild("belnetorEtikettendruckPositionen", BelegProxyBelegEtikettenToContainerEtiketten(posEtiketten));

                // The config list is transferred the same way as the positions list, under its own
                // child name.
                List<BelegerfassungEtikettendruckPosition> posEtikettenConfig = new List<BelegerfassungEtikettendruckPosition>();
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionenConfig"))
                    posEtikettenConfig = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionenConfig"] as List<BelegerfassungEtikettendruckPosition>;
                container.SetChild("belnetorEtikettendruckPositionenConfig", BelegProxyBelegEtikettenToContainerEtiketten(posEtikettenConfig));

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is logged before being passed on to the caller.
                throw ex;
            }
        }

        /// <summary>
        /// Tansferiere die Etiketten in die Datencontainer:
        /// </summary>
        /// <param name="posEtiketten"></param>
        /// <returns></returns>
        private DataContainerSet BelegProxyBelegEtikettenToContainerEtiketten(IEnumerable<BelegerfassungEtikettendruckPosition> posEtiketten)
        {
            try
            {
                // A null input returns this empty set. That covers a failed "as" cast on the
                // caller's property bag value.
                var dcs = new DataContainerSet();
                if (posEtiketten == null)
                    return dcs;
                foreach (var posEtikette in posEtiketten)
                {
                    var dc = new DataContainer();
                    // The record's values are copied into the container using the property list
                    // from HelperFunctions.GetProperties. Its Parameters are then added through
                    // ClientInfosToContainer.
                    ObjectToContainer(posEtikette, dc, string.Empty, HelperFunctions.GetProperties<BelegerfassungEtikettendruckPosition>(posEtikette));
                    ClientInfosToContainer(posEtikette.Parameters, dc);
                    // The Timestamp bytes are turned into a string and base64-encoded as the
                    // VersionStamp. BelegProxyContainerEtikettenToBelegEtiketten reverses this
                    // with Base64Decode and StringToByteArray.
                    dc.VersionStamp = ConverterTools.ByteArrayToString(posEtikette.Timestamp).Base64Encode();
                    dcs.Add(dc);
                }

                return dcs;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }


        /// <summary>
        /// Connector-Transfer-Method Container <--> Beleg
        /// </summary>
        /// <param name="beleg">Beleg</param>
        /// <param name="container">Container</param>
        public void BelegProxyContainerToBeleg(Beleg beleg, DataContainer container)
        {
            try
            {

                // Unlike the opposite direction, a scalar field is only written when the container
                // has it. Absent fields keep whatever value the bag already holds.
                if (container.ContainsField("belnetorEtikettierungConnId"))
                    beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"] = container.GetValue<int>("belnetorEtikettierungConnId");

                if (container.ContainsField("belnetorEtikettierungDruckjobId"))
                    beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"] = container.GetValue<int>("belnetorEtikettierungDruckjobId");

                if (container.ContainsField("belnetorEtikettierungUsername"))
                    beleg.GarritixProperties.StringValues["belnetorEtikettierungUsername"] = container.GetValue<string>("belnetorEtikettierungUsername");

                // The container's boolean cancel flag is stored back in the bag as a short,
                // matching the ShortValues read in BelegProxyBelegToContainer.
                if (container.ContainsField("belnetorEtikettierungCanceled"))
                    beleg.GarritixProperties.ShortValues["belnetorEtikettierungCanceled"] = ConversionHelper.ToInt16(container.GetValue<bool>("belnetorEtikettierungCanceled"));

                if (container.ContainsField("belnetorEtikettierungCanceledMessage"))
                    beleg.GarritixProperties.StringValues["belnetorEtikettierungCanceledMessage"] = container.GetValue<string>("belnetorEtikettierungCanceledMessage");

                // The positions key is always overwritten. A container without this child replaces
                // any existing positions with an empty list.
                IEnumerable<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (container.ContainsChild("belnetorEtikettendruckPositionen"))
                    posEtiketten = BelegProxyContainerEtikettenToBelegEtiketten(container.GetChild<DataContainerSet>("belnetorEtikettendruckPositionen"));
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] = posEtiketten;

                // The config list follows the same rule: a missing child resets the config key to
                // an empty list.
                IEnumerable<BelegerfassungEtikettendruckPosition> posEtikettenConfig = new List<BelegerfassungEtikettendruckPosition>();
                if (container.ContainsChild("belnetorEtikettendruckPositionenConfig"))
                    posEtikettenConfig = BelegProxyContainerEtikettenToBelegEtiketten(container.GetChild<DataContainerSet>("belnetorEtikettendruckPositionenConfig"));
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionenConfig"] = posEtikettenConfig;

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Tansferiere die Etiketten in die Libaries
        /// </summary>
        /// <param name="dtoPosEtiketten"></param>
        /// <returns></returns>
        private IEnumerable<BelegerfassungEtikettendruckPosition> BelegProxyContainerEtikettenToBelegEtiketten(DataContainerSet dtoPosEtiketten)
        {
            try
            {
                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                // An empty container set skips the loop and returns an empty list.
                if (dtoPosEtiketten.Count > 0)
                {
                    posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                    foreach (DataContainer item in dtoPosEtiketten)
                    {
                        var posEtikette = new BelegerfassungEtikettendruckPosition();
                        // This mirrors the record transfer in
                        // BelegProxyBelegEtikettenToContainerEtiketten: values are filled through
                        // the same property list, then Parameters are restored from the container.
                        ContainerToObject(item, HelperFunctions.GetProperties<BelegerfassungEtikettendruckPosition>(posEtikette), posEtikette, string.Empty);
                        ContainerToClientInfos(posEtikette.Parameters, item);
                        // The VersionStamp is decoded back into the Timestamp byte array that the
                        // opposite transfer encoded.
                        posEtikette.Timestamp = ConverterTools.StringToByteArray(item.VersionStamp.Base64Decode());
                        posEtiketten.Add(posEtikette);
                    }
                }
                return posEtiketten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }


        #endregion
    }
}
