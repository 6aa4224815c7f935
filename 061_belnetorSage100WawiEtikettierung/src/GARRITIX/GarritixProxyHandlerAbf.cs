/*
 * Keeps the label-print data for a sales document in its GARRITIX property bag and moves it to and
 * from a DataContainer. Prepare builds one label position per print item from
 * EtikettenDruckManager and stores the list under both the positions key and the config key.
 * GroupConfigItems then replaces the config entry with totals per report and printer. The two
 * proxy methods carry the connection id, print job id, user name and both lists through
 * ObjectToContainer and ContainerToObject from ProxyBase, with Timestamp travelling as the
 * container's VersionStamp.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Renlarex.OfficeLine.Shared.Helper;
using belnetor.Sage100.RealTimeData;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using Renlarex.OfficeLine.Shared.Customizing;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Etikettierung.GARRITIX
{
    /// <summary>
    /// Handler für RealTimeDaten
    /// </summary>
    public class GarritixProxyHandlerAbf : ProxyBase
    {
        #region Belegerfassung
        /// <summary>
        /// The print mode comes from Erfassungsart: 4000 gives LieferscheinRealtime and every other
        /// value gives BelegerfassungRealtime. The manager always gets the logged-in user name.
        /// </summary>
        public static void Prepare(Mandant mandant, Beleg beleg)
        {
            try
            {
                EtikettModes mode = ((int)beleg.Erfassungsart) == 4000 ? EtikettModes.LieferscheinRealtime : EtikettModes.BelegerfassungRealtime;
                EtikettenDruckManager etikettenDruckManager = new EtikettenDruckManager(mandant, mandant.Benutzer.Name, mode, true);
                int druckjobId = 0;
                int connId = 0;
                // The manager is only prepared when both the print job id and the connection id
                // are already present in the GARRITIX properties. Otherwise DruckEtiketten stays as the
                // constructor left it, and the lists written below hold whatever it yields.
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettierungDruckjobId") && beleg.GarritixProperties.ExistParameter("belnetorEtikettierungConnId"))
                {
                    druckjobId = ConversionHelper.ToInt32(beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"]);
                    connId = ConversionHelper.ToInt32(beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"]);
                    
                    etikettenDruckManager.Prepare(beleg);
                    // Only when the prepare produced at least one label are the manager's ConnId
                    // and DruckJob.Id written back, together with the current user name, replacing
                    // the values just read; with no labels the stored ids stay as they were.
                    if(etikettenDruckManager.DruckEtiketten.Any())
                    {
                        beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"] = etikettenDruckManager.ConnId;
                        beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"] = etikettenDruckManager.DruckJob.Id;
                        beleg.GarritixProperties.StringValues["belnetorEtikettierungUsername"] = mandant.Benutzer.Name;
                    }
                }

                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionen"))
                    posEtiketten = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] as List<BelegerfassungEtikettendruckPosition>;

                posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                // Each print item becomes one position. A null AnzahlEtiketten maps to 0, a null
                // Verfallsdatum to DateTime.MinValue, and DruckjobSubId takes the item's ID.
                foreach (DruckArtikelItem druckEtikett in etikettenDruckManager.DruckEtiketten)
                {
                    BelegerfassungEtikettendruckPosition posEtikett = new BelegerfassungEtikettendruckPosition()
                    {
                        PosNummer = druckEtikett.DruckEtikettDetails.Position,
                        Artikelnummer = druckEtikett.Artikelnummer,
                        AuspraegungId = druckEtikett.AuspraegungId,
                        Matchcode = druckEtikett.Matchcode,
                        Menge = druckEtikett.DruckEtikettDetails.Menge,
                        Mengeneinheit = druckEtikett.DruckEtikettDetails.Mengeneinheit,
                        Mengenart = druckEtikett.DruckEtikettDetails.Mengenart,
                        ChargeSerienNr = druckEtikett.ChargeSeriennummer,
                        ChargeSerienNrModus = druckEtikett.ChargeSeriennummerModus,
                        ChargeSerienNrModusText = string.Empty,
                        Faktor = druckEtikett.Config.Faktor,
                        Anzahl = druckEtikett.AnzahlEtiketten ?? 0,
                        Standardanzahl = druckEtikett.Config.Standardanzahl,
                        Drucker = druckEtikett.DruckerName,
                        Bericht = druckEtikett.BerichtName,
                        Verfallsdatum = druckEtikett.Verfallsdatum ?? DateTime.MinValue,
                        AuspraegungText = druckEtikett.VariantenText,
                        DruckjobSubId = druckEtikett.ID
                    };
                    posEtiketten.Add(posEtikett);
                }
                // One list instance is stored under both keys, so the config entry mirrors the
                // positions one to one until GroupConfigItems replaces it.
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] = posEtiketten;
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionenConfig"] = posEtiketten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Replaces the config list with one entry per distinct Bericht and Drucker pair, keeping
        /// only those two fields and the summed Anzahl. For example, positions (R1, P1, 2), (R1,
        /// P1, 3) and (R2, P1, 1) give config (R1, P1, 5) and (R2, P1, 1). Without a positions
        /// entry the config is left unchanged.
        /// </summary>
        public static void GroupConfigItems(Mandant mandant, Beleg beleg)
        {
            try
            {
                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (!beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionen"))
                    return;
                posEtiketten = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] as List<BelegerfassungEtikettendruckPosition>;
                List<BelegerfassungEtikettendruckPosition> posEtikettenConfig = new List<BelegerfassungEtikettendruckPosition>();

                foreach (BelegerfassungEtikettendruckPosition posItem in posEtiketten)
                {
                    // Matching uses C# string equality on both fields, so names that differ only
                    // in case form separate groups.
                    if (!posEtikettenConfig.Any(p => p.Bericht == posItem.Bericht && p.Drucker == posItem.Drucker))
                        posEtikettenConfig.Add(new BelegerfassungEtikettendruckPosition
                        {
                            Bericht = posItem.Bericht,
                            Drucker = posItem.Drucker,
                            Anzahl = posItem.Anzahl
                        });
                    else
                        posEtikettenConfig.FirstOrDefault(p => p.Bericht == posItem.Bericht && p.Drucker == posItem.Drucker).Anzahl += posItem.Anzahl;
                }

                var index = -1;
                // The grouped entries get their DruckjobSubId values in list order from the
                // post-incremented counter.
                posEtikettenConfig.ForEach(p => p.DruckjobSubId = index++);

                // Only the config entry is replaced; the positions list stays as it was.
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionenConfig"] = posEtikettenConfig;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }

        /// <summary>
        /// Writes 0 or an empty string when an id or the user name is absent, so the container
        /// always holds all three fields.
        /// </summary>
        public void BelegProxyBelegToContainer(Beleg beleg, DataContainer container)
        {
            try
            {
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

                IEnumerable<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                // A stored value that is not a List of positions becomes null through the as cast,
                // and the conversion below turns null into an empty set.
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionen"))
                    posEtiketten = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] as List<BelegerfassungEtikettendruckPosition>;

                container.SetChild("belnetorEtikettendruckPositionen", BelegProxyBelegEtikettenToContainerEtiketten(posEtiketten));

                IEnumerable<BelegerfassungEtikettendruckPosition> posEtikettenConfig = new List<BelegerfassungEtikettendruckPosition>();
                if (beleg.GarritixProperties.ExistParameter("belnetorEtikettendruckPositionenConfig"))
                    posEtikettenConfig = beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionenConfig"] as List<BelegerfassungEtikettendruckPosition>;

                container.SetChild("belnetorEtikettendruckPositionenConfig", BelegProxyBelegEtikettenToContainerEtiketten(posEtikettenConfig));
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Builds one container per position. Properties are copied with ObjectToContainer and
        /// Parameters with ClientInfosToContainer; a null input yields an empty set.
        /// </summary>
        private DataContainerSet BelegProxyBelegEtikettenToContainerEtiketten(IEnumerable<BelegerfassungEtikettendruckPosition> posEtiketten)
        {
            try
            {
                DataContainerSet containerSet = new DataContainerSet();

                if (posEtiketten == null)
                    return containerSet;

                foreach (BelegerfassungEtikettendruckPosition etikett in posEtiketten)
                {
                    DataContainer dataContainer = new DataContainer();
                    ObjectToContainer(etikett, dataContainer, String.Empty, HelperFunctions.GetProperties(etikett));
                    ClientInfosToContainer(etikett.Parameters, dataContainer);
                    // The Timestamp bytes travel as a Base64 string in VersionStamp.
                    // BelegProxyContainerEtikettenToBelegEtiketten reverses this with Base64Decode
                    // and StringToByteArray, so the two conversions must stay paired.
                    dataContainer.VersionStamp = ConverterTools.ByteArrayToString(etikett.Timestamp).Base64Encode();
                    containerSet.Add(dataContainer);
                }
                return containerSet;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// The id and user-name fields are overwritten only when the container holds them. Both
        /// lists are always replaced, with an empty list when the child is missing, so a container
        /// without positions clears them.
        /// </summary>
        public void BelegProxyContainerToBeleg(Beleg beleg, DataContainer container)
        {
            try
            {
                if (container.ContainsField("belnetorEtikettierungConnId"))
                    beleg.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"] = container.GetValue<int>("belnetorEtikettierungConnId");

                if (container.ContainsField("belnetorEtikettierungDruckjobId"))
                    beleg.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"] = container.GetValue<int>("belnetorEtikettierungDruckjobId");

                if (container.ContainsField("belnetorEtikettierungUsername"))
                    beleg.GarritixProperties.StringValues["belnetorEtikettierungUsername"] = container.GetValue<string>("belnetorEtikettierungUsername");

                IEnumerable<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();
                if (container.ContainsChild("belnetorEtikettendruckPositionen"))
                    posEtiketten = BelegProxyContainerEtikettenToBelegEtiketten(container.GetChild<DataContainerSet>("belnetorEtikettendruckPositionen"));
                // The stored value is always a List, which Prepare, GroupConfigItems and
                // BelegProxyBelegToContainer rely on because they read it back with as List.
                beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"] = posEtiketten;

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
        /// Rebuilds positions from a container set; an empty set yields an empty list.
        /// </summary>
        private IEnumerable<BelegerfassungEtikettendruckPosition> BelegProxyContainerEtikettenToBelegEtiketten(DataContainerSet dtoPosEtiketten)
        {
            try
            {
                List<BelegerfassungEtikettendruckPosition> posEtiketten = new List<BelegerfassungEtikettendruckPosition>();

                if (dtoPosEtiketten.Count > 0)
                {
                    posEtiketten = new List<BelegerfassungEtikettendruckPosition>();

                    foreach (DataContainer container in dtoPosEtiketten)
                    {
                        BelegerfassungEtikettendruckPosition posEtikett = new BelegerfassungEtikettendruckPosition();
                        // Fields are filled with the same property list that was used for writing,
                        // then Parameters and Timestamp are restored from the container.
                        ContainerToObject(container, HelperFunctions.GetProperties(posEtikett), posEtikett, String.Empty);
                        ContainerToClientInfos(posEtikett.Parameters, container);
                        posEtikett.Timestamp = ConverterTools.StringToByteArray(container.VersionStamp.Base64Decode());

                        posEtiketten.Add(posEtikett);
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

        #endregion Belegerfassung
    }
}
