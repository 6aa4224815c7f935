/*
 * Moves additional-cost data between documents or line items and key/value transfer containers,
 * and forwards document service calls to a handler. The document writer turns each cost item into
 * a JSON field inside a named child set, and stores the cost manager and the reference helper as
 * JSON strings in named fields. The document reader rebuilds these objects under the same
 * parameter names and links parent references again. The line-item pair does the same for a
 * position key, two capture IDs and a per-line reference helper. The constant names are the only
 * link between each writer and its reader, so both sides must change together.
 */
using belnetor.OfficeLine.Integration.Extensions;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.DataService;
using Newtonsoft.Json;
using Renlarex.Core.Data;
using Renlarex.Core.Data.ExtensionMethods;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.GARRITIX
{
    /// <summary>
    /// Static GARRITIX callbacks that move additional-cost data between a document or line item and its
    /// transfer container. Each callback returns true on success and false after logging any
    /// exception, so no exception reaches the caller.
    /// </summary>
    public class GarritixProxyHandler
    {
        #region DataContainerNames

        /// <summary>
        /// Child-set names for the document's cost collections. BelegToContainer can write all four
        /// of them, but ContainerToBeleg reads back only the first two; the two Referenzen sets are
        /// not restored by this class.
        /// </summary>
        private const string DataContainerChildBelegZkCollection = "BelnetorZusatzkostenBelegZkCollection";
        private const string DataContainerChildBelegZkCollectionLoad = "BelnetorZusatzkostenBelegZkCollectionLoad";
        private const string DataContainerChildBelegZkReferenzenCollection = "BelnetorZusatzkostenBelegZkReferenzenCollection";
        private const string DataContainerChildBelegZkReferenzenCollectionLoad = "BelnetorZusatzkostenBelegZkReferenzenCollectionLoad";
        /// <summary>
        /// These fields hold JSON strings. The reference-helper field name is used both in the
        /// document container and in each line item's container, so the same key carries different
        /// helpers at the two levels.
        /// </summary>
        private const string DataContainerFieldBelegZusatzkostenManager = "BelnetorZusatzkostenBelegZkManagerJson";
        private const string DataContainerFieldBelegReferenzenHelper = "BelnetorZusatzkostenBelegReferenzenHelperJson";

        /// <summary>
        /// Line-item field names: the position key is stored as a string, and the two capture IDs
        /// are stored as ints.
        /// </summary>
        private const string DataContainerFieldBelegPositionPosKey = "BelnetorZusatzkostenPositionKey";
        private const string DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuCharge = "BelnetorZusatzkostenPosErfassungsIdBelegZuCharge";
        private const string DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuFa = "BelnetorZusatzkostenPosErfassungsIdBelegZuFa";

        #endregion DataContainerNames

        private const bool DataContainerForBelegZusatzkostenCollection = true;
        private const bool DataContainerForBelegZusatzkostenManager = true;
        private const bool DataContainerForBelegReferenzenHelper = true;
        private const bool DataContainerForBelegPositionDetails = true;

        private const bool LogZkCollection = true;
        private const bool LogZkItem = true;

        internal static bool RegisterAutoSerializer(IGarritixContext context)
        {
            return true;
        }
        /// <summary>
        /// Writes up to four cost collections as child sets, then the cost manager JSON and the
        /// reference helper JSON, into the document's container. Returns true without writing
        /// anything when the document has no GARRITIX properties.
        /// </summary>
        internal static bool BelegToContainer(IGarritixContext context)
        {
            try
            {
                #region GarritixContext
                TraceLog.LogVerbose("BelegToContainer - ZusatzkostenCollection, ZusatzkostenReferenzenCollection, ZusatzkostenManager");

                // A null context, or a context of any other type, makes the `as` cast yield null
                // and throws ArgumentNullException. The catch below logs it and the method returns
                // false.
                GarritixContextBelegProxyBelegToContainer garritixContext = context as GarritixContextBelegProxyBelegToContainer ?? throw new ArgumentNullException("context");
                Beleg beleg = garritixContext.Beleg;
                Mandant mandant = garritixContext.Mandant;

                if (beleg.GarritixProperties == null)
                    return true;
                #endregion

                string key = null;
                string value = null;

                #region ZusatzkostenCollection
                if (true)
                {
                    string paramZkCollectionNames = null;
                    string dataContainerChildName = null;

                    // Each pass maps one property parameter to one child-set name. For example, i
                    // = 3 reads the "belnetorZusatzkostenReferenzen" property and writes it to the
                    // ReferenzenCollection child. Adding a collection means adding a case and
                    // raising the loop bound.
                    for (int i = 1; i <= 4; i++)
                    {
                        switch (i)
                        {
                            case 1:
                                {
                                    paramZkCollectionNames = "belnetorZusatzkosten";
                                    dataContainerChildName = DataContainerChildBelegZkCollection;
                                    break;
                                }
                            case 2:
                                {
                                    paramZkCollectionNames = "belnetorZusatzkostenLoad";
                                    dataContainerChildName = DataContainerChildBelegZkCollectionLoad;
                                    break;
                                }
                            case 3:
                                {
                                    paramZkCollectionNames = "belnetorZusatzkostenReferenzen";
                                    dataContainerChildName = DataContainerChildBelegZkReferenzenCollection;
                                    break;
                                }
                            case 4:
                                {
                                    paramZkCollectionNames = "belnetorZusatzkostenReferenzenLoad";
                                    dataContainerChildName = DataContainerChildBelegZkReferenzenCollectionLoad;
                                    break;
                                }
                        }

                        // When the parameter is absent, no child set is written at all.
                        // ContainerToBeleg then finds no child and leaves the receiving document's
                        // existing collection untouched.
                        if (!beleg.GarritixProperties.ExistParameter(paramZkCollectionNames))
                            continue;

                        #region DataContainerSet
                        // The stored object must be a ZusatzkostenCollection. Any other type
                        // throws an exception, which is logged, and the whole callback returns
                        // false.
                        ZusatzkostenCollection zkCollection = (ZusatzkostenCollection)beleg.GarritixProperties.ObjectValues[paramZkCollectionNames];

                        DataContainerSet dc = new DataContainerSet();

                        foreach (var itemZk in zkCollection)
                        {
                            var dataContainerBelegZkItem = new DataContainer();
                            // Parent references are reset on the live item before it is
                            // serialized. ContainerToBeleg restores them with SetParentReference
                            // after deserializing, so the reset and that restore have to stay
                            // paired.
                            itemZk.ResetParentReference(true, true);
                            // nameof yields the literal field name "JsonText". ContainerToBeleg
                            // reads itemZk["JsonText"] as a hard-coded string, so renaming the
                            // JsonText property would silently break reading.
                            dataContainerBelegZkItem.Fill(nameof(itemZk.JsonText), JsonConvert.SerializeObject(itemZk));
                            dc.Add(dataContainerBelegZkItem);
                            TraceLog.LogVerbose($"DataContainer für Zusatzkosten '{itemZk.Kostenart}' hinzugefügt");
                        }

                        // An empty collection still produces an empty set under this name. The
                        // reader then replaces the target collection with an empty one instead of
                        // leaving it alone.
                        garritixContext.DataContainer.SetChild(dc, dataContainerChildName);
                        TraceLog.LogVerbose($"DataContainerSet für Zusatzkosten '{dataContainerChildName}' hinzugefügt");
                        #endregion
                    }
                }
                #endregion

                #region ZusatzkostenManager
                if (true)
                {
                    string paramZkManagerName = "belnetorZusatzkostenManager";
                    key = DataContainerFieldBelegZusatzkostenManager;
                    value = null;

                    if (beleg.GarritixProperties.ExistParameter(paramZkManagerName))
                    {
                        ZusatzkostenManager zkManager = (ZusatzkostenManager)beleg.GarritixProperties.ObjectValues[paramZkManagerName];

                        value = JsonConvert.SerializeObject(zkManager);
                    }

                    // The field is filled even when value is null, so it always exists. The reader
                    // treats a null or empty value as "no manager" and keeps whatever manager the
                    // target document already has.
                    garritixContext.DataContainer.Fill(key, value);
                }
                #endregion

                #region BelegReferenzenHelper
                if (true)
                {
                    key = DataContainerFieldBelegReferenzenHelper;
                    value = null;

                    if (BasicFunctions.BelegHatZusatzkostenBelegReferenzenHelper(beleg))
                    {
                        BelegReferenzenHelper belegReferenzenHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(mandant, beleg);

                        // The null-conditional call lets a null helper pass through. JsonConvert
                        // serializes null as the string "null". The reader does not treat that
                        // string as empty, but deserializing it yields null, so nothing is set.
                        belegReferenzenHelper?.PrepareForSerialisierung();
                        value = JsonConvert.SerializeObject(belegReferenzenHelper);
                    }

                    garritixContext.DataContainer.Fill(key, value);
                }
                #endregion

                return true;
            }
            catch (Exception ex)
            {
                // Any failure in any section is only logged. Fields that were filled before the
                // exception stay in the container.
                TraceLog.LogException(ex);
                return false;
            }
        }
        /// <summary>
        /// Restores what BelegToContainer wrote. It creates GARRITIX properties when they are missing,
        /// so a document without them can still receive data.
        /// </summary>
        internal static bool ContainerToBeleg(IGarritixContext context)
        {
            try
            {
                #region GarritixContext

                TraceLog.LogVerbose("ContainerToBeleg - ZusatzkostenCollection, ZusatzkostenReferenzenCollection, ZusatzkostenManager");

                // Same cast rule as the writer: a wrong or null context ends in a logged exception
                // and false.
                GarritixContextBelegProxyContainerToBeleg garritixContext = context as GarritixContextBelegProxyContainerToBeleg ?? throw new ArgumentNullException("context");
                Beleg beleg = garritixContext.Beleg;
                Mandant mandant = garritixContext.Mandant;

                // A fresh ParameterBag gives the ObjectValues assignments below a target. Without
                // it, writing a collection into a document that has no properties would fail.
                if (beleg.GarritixProperties == null)
                    beleg.GarritixProperties = new ParameterBag();
                #endregion

                string key = null;
                string value = null;

                #region ZusatzkostenCollection
                if (true)
                {
                    string paramZkCollectionName = null;
                    string dataContainerChildName = null;

                    // Only the plain and "Load" collections are restored. Their parameter names
                    // must match the first two cases of the writer.
                    for (int i = 1; i <= 2; i++)
                    {
                        switch (i)
                        {
                            case 1:
                                {
                                    paramZkCollectionName = "belnetorZusatzkosten";
                                    dataContainerChildName = DataContainerChildBelegZkCollection;
                                    break;
                                }
                            case 2:
                                {
                                    paramZkCollectionName = "belnetorZusatzkostenLoad";
                                    dataContainerChildName = DataContainerChildBelegZkCollectionLoad;
                                    break;
                                }
                        }

                        // A missing child set means the writer had no such parameter. The existing
                        // collection on this document is then kept as it is.
                        if (!garritixContext.DataContainer.ChildEntries.Any(c => c.Key == dataContainerChildName))
                            continue;

                        DataContainerSet dc = (DataContainerSet)garritixContext.DataContainer.GetChild(dataContainerChildName);

                        #region vorhandene Position initialisieren
                        // The old collection is cleared in place before it is replaced. Any other
                        // code still holding that instance therefore sees it as empty, not as
                        // stale data.
                        if (beleg.GarritixProperties.ExistParameter(paramZkCollectionName))
                        {
                            ZusatzkostenCollection zkCollectionVorhanden = (ZusatzkostenCollection)beleg.GarritixProperties.ObjectValues[paramZkCollectionName];
                            zkCollectionVorhanden?.Clear();
                        }
                        #endregion

                        #region ZusatzkostenCollection neu instanziieren und eintragen
                        // The new collection is installed before the null check on the set. A
                        // child entry whose set is null therefore still leaves an empty,
                        // initialized collection on the document.
                        ZusatzkostenCollection zkCollection = new ZusatzkostenCollection();
                        zkCollection.Initialize();
                        beleg.GarritixProperties.ObjectValues[paramZkCollectionName] = zkCollection;
                        #endregion

                        if (dc == null)
                            continue;

                        #region ZusatzkostenCollection aus DataContainerSet einlesen
                        foreach (DataContainer itemZk in dc)
                        {
                            // Each child container holds exactly one JSON-serialized item under
                            // "JsonText". A value that is missing or not valid JSON throws, and
                            // the whole callback returns false.
                            ZusatzkostenItem zkItem = JsonConvert.DeserializeObject<ZusatzkostenItem>(ConversionHelper.ToString(itemZk["JsonText"]));
                            // Links are rebuilt from the bottom up. First each split entry gets
                            // the item as its parent, then the item gets the collection as its
                            // parent, and only then is the item added.
                            zkItem.ZusatzkostenSplit.ForEach(p => zkItem.SetParentReference(p, true));
                            zkCollection.SetParentReference(zkItem, true);
                            zkCollection.Add(zkItem);
                            TraceLog.LogVerbose($"Zusatzkosten '{zkItem.Kostenart}' aus DataContainer hinzugefügt");
                        }
                        TraceLog.LogVerbose($"Zusatzkosten '{paramZkCollectionName}' aus DataContainerSet hinzugefügt");
                        #endregion
                    }
                }
                #endregion

                #region ZusatzkostenManager
                if (true)
                {
                    string paramZkManagerName = "belnetorZusatzkostenManager";
                    key = DataContainerFieldBelegZusatzkostenManager;
                    ZusatzkostenManager zkManager = null;

                    // The manager is replaced only when the field exists and holds a non-empty
                    // string that deserializes to an object. Otherwise the document keeps its
                    // current manager.
                    if (garritixContext.DataContainer.ContainsField(key))
                    {
                        value = garritixContext.DataContainer.GetValue<string>(key);
                        if (!string.IsNullOrEmpty(value))
                            zkManager = JsonConvert.DeserializeObject<ZusatzkostenManager>(ConversionHelper.ToString(value));
                    }

                    if (zkManager != null)
                        BasicFunctions.SetZusatzkostenManager(zkManager, beleg);
                }
                #endregion

                #region BelegReferenzenHelper
                if (true)
                {
                    string paramBelegReferenzenHelperName = "belnetorZusatzkostenBelegReferenzenHelper";
                    key = DataContainerFieldBelegReferenzenHelper;
                    BelegReferenzenHelper belegReferenzenHelper = null;

                    if (garritixContext.DataContainer.ContainsField(key))
                    {
                        value = garritixContext.DataContainer.GetValue<string>(key);
                        if (!string.IsNullOrEmpty(value))
                            belegReferenzenHelper = JsonConvert.DeserializeObject<BelegReferenzenHelper>(ConversionHelper.ToString(value));

                        // A helper that is not a parent helper is initialized with itself as the
                        // argument. A parent helper is instead used below to initialize the
                        // helpers of the line items.
                        if (belegReferenzenHelper != null && !belegReferenzenHelper.IsParentBelegReferenzenHelper)
                        {
                            belegReferenzenHelper.Initialize(belegReferenzenHelper);
                        }
                    }

                    if (belegReferenzenHelper != null)
                    {
                        // The document helper is stored before the line items are visited, so line
                        // helpers are initialized against the helper the document now holds.
                        BasicFunctions.SetZusatzkostenBelegReferenzenHelper(belegReferenzenHelper, beleg);

                        if (belegReferenzenHelper.IsParentBelegReferenzenHelper)
                        {
                            // Only standard positions are considered. Within these, only line
                            // helpers that exist and have no parent helper yet are initialized, so
                            // lines that are already linked keep their link.
                            foreach (var position in beleg.Positionen
                                .Where(p => p.Positionstyp == Positionstyp.Standardposition))
                            {
                                if (BasicFunctions.PositionHatZusatzkostenBelegReferenzenHelper(position))
                                {
                                    BelegReferenzenHelper posBelegReferenzenHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(mandant, position);

                                    if (posBelegReferenzenHelper != null
                                        && !posBelegReferenzenHelper.HatParentBelegReferenzenHelper)
                                    {
                                        posBelegReferenzenHelper.Initialize(belegReferenzenHelper);
                                    }
                                }
                            }
                        }
                    }
                }
                #endregion

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return false;
            }
        }
        /// <summary>
        /// Unlike the document-level writer, this one returns early, before the position key and
        /// the capture IDs, when the line item has no GARRITIX properties. None of the fields below are
        /// written in that case.
        /// </summary>
        internal static bool BelegPositionToContainerPosition(IGarritixContext context)
        {
            try
            {
                #region GarritixContext
                TraceLog.LogVerbose("BelegPositionToContainerPosition - Zusatzkosten");

                // Cast rule as above: a wrong or null context type is logged and yields false
                // before any field is written.
                GarritixContextBelegPositionProxyBelegPositionToContainerPosition garritixContext =
                    context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition ?? throw new ArgumentNullException("context");
                BelegPosition position = garritixContext.Position;
                Mandant mandant = garritixContext.Mandant;

                if (position.GARRITIXProperties == null)
                    return true;
                #endregion

                string key = null;
                string value = null;

                #region BelegPositionKey
                if (true)
                {
                    key = DataContainerFieldBelegPositionPosKey;
                    // GetBelegPositionKey's string is written as returned.
                    // ContainerPositionToBelegPosition passes it through ConversionHelper.ToString
                    // when reading it back.
                    value = BasicFunctions.GetBelegPositionKey(position);
                    garritixContext.DataContainerPosition.Fill(key, value);
                }
                #endregion

                #region Zuordnung Erfassungs-ID BelegZuCharge
                if (true)
                {
                    key = DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuCharge;
                    // The capture ID from the charge assignment helper is stored as an int. The
                    // reader converts it back with ConversionHelper.ToInt32.
                    int value2 = BelegZuordnungChargeHelper.GetBelegPositionErfassungsId(position);
                    garritixContext.DataContainerPosition.Fill(key, value2);
                }
                #endregion

                #region Zuordnung Erfassungs-ID BelegZuFa
                if (true)
                {
                    key = DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuFa;
                    // Same pattern for the production-order (PPS) assignment; this value is kept
                    // in its own field so the two IDs never overwrite each other.
                    int value2 = BelegZuordnungPpsHelper.GetBelegPositionErfassungsId(position);
                    garritixContext.DataContainerPosition.Fill(key, value2);
                }
                #endregion

                #region BelegReferenzenHelper
                if (true)
                {
                    key = DataContainerFieldBelegReferenzenHelper;
                    value = null;

                    // Same null handling as the document writer. The field is always written, and
                    // a missing helper ends up as null, or as the string "null" when the lookup
                    // returns nothing.
                    if (BasicFunctions.PositionHatZusatzkostenBelegReferenzenHelper(position))
                    {
                        BelegReferenzenHelper belegReferenzenHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(mandant, position);

                        belegReferenzenHelper?.PrepareForSerialisierung();
                        value = JsonConvert.SerializeObject(belegReferenzenHelper);
                    }

                    garritixContext.DataContainerPosition.Fill(key, value);
                }
                #endregion

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return false;
            }
        }
        /// <summary>
        /// GARRITIX properties are created when missing, but only after the context cast. Each field is
        /// restored only if its key is present, so data from an older container leaves the current
        /// values unchanged.
        /// </summary>
        internal static bool ContainerPositionToBelegPosition(IGarritixContext context)
        {
            try
            {
                #region GarritixContext
                TraceLog.LogVerbose("ContainerPositionToBelegPosition - Zusatzkosten");

                GarritixContextBelegPositionProxyContainerPositionToBelegPosition garritixContext =
                    context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition ?? throw new ArgumentNullException("context");
                BelegPosition position = garritixContext.Position;
                Mandant mandant = garritixContext.Mandant;

                #endregion

                string key = null;
                string value = null;

                if (position.GARRITIXProperties == null)
                    position.GARRITIXProperties = new ParameterBag();

                #region BelegPositionKey
                // A present position key is always applied, even an empty one.
                // ConversionHelper.ToString decides what a null container value becomes.
                if (garritixContext.DataContainerPosition.ContainsField(DataContainerFieldBelegPositionPosKey))
                    BasicFunctions.SetBelegPositionKey(position, ConversionHelper.ToString(garritixContext.DataContainerPosition[DataContainerFieldBelegPositionPosKey]));
                #endregion

                #region Zuordnung Erfassungs-ID BelegZuCharge
                // A present charge capture ID is converted with ConversionHelper.ToInt32 before it
                // is set. That conversion decides how a null or non-numeric value is handled.
                if (garritixContext.DataContainerPosition.ContainsField(DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuCharge))
                    BelegZuordnungChargeHelper.SetBelegPositionErfassungsId(position, ConversionHelper.ToInt32(garritixContext.DataContainerPosition[DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuCharge]));
                #endregion

                #region Zuordnung Erfassungs-ID BelegZuFa
                if (garritixContext.DataContainerPosition.ContainsField(DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuFa))
                    BelegZuordnungPpsHelper.SetBelegPositionErfassungsId(position, ConversionHelper.ToInt32(garritixContext.DataContainerPosition[DataContainerFieldBelegPositionErfassungsIdZuordnenBelegZuFa]));
                #endregion

                #region BelegReferenzenHelper
                if (true)
                {
                    key = DataContainerFieldBelegReferenzenHelper;
                    BelegReferenzenHelper belegReferenzenHelper = null;

                    if (garritixContext.DataContainerPosition.ContainsField(key))
                    {
                        value = garritixContext.DataContainerPosition.GetValue<string>(key);
                        if (!string.IsNullOrEmpty(value))
                            belegReferenzenHelper = JsonConvert.DeserializeObject<BelegReferenzenHelper>(ConversionHelper.ToString(value));

                        // A restored line helper is linked to the parent document's helper only
                        // when that document already has one. Otherwise the helper is still
                        // stored, but without that initialization.
                        if (belegReferenzenHelper != null)
                        {
                            if (BasicFunctions.BelegHatZusatzkostenBelegReferenzenHelper(position.Parent))
                            {
                                belegReferenzenHelper.Initialize(BasicFunctions.GetZusatzkostenBelegReferenzenHelper(mandant, position.Parent));
                            }
                        }
                    }

                    // A missing field, an empty string or a JSON "null" all leave the line's
                    // existing helper in place.
                    if (belegReferenzenHelper != null)
                    {
                        BasicFunctions.SetZusatzkostenBelegReferenzenHelper(belegReferenzenHelper, position);
                    }
                }
                #endregion

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return false;
            }
        }
        /// <summary>
        /// Passes the client, the document and the service call from the context to
        /// BelegServiceCallHandler. A wrong context type or a missing document throws, and the
        /// method logs the exception and returns false.
        /// </summary>
        internal static bool BelegServiceCall(IGarritixContext context)
        {
            try
            {
                TraceLog.LogVerbose("EK-/VKBelegProxyServiceCall - Zusatzkosten");

                GarritixContextBelegProxyServiceCall garritixContext = context as GarritixContextBelegProxyServiceCall ?? throw new ArgumentNullException("context");
                // The document is checked separately from the context, because a valid
                // service-call context can still carry no document.
                Beleg beleg = garritixContext.Beleg ?? throw new ArgumentNullException("Beleg");

                BelegServiceCallHandler.HandleBelegPositionServiceCall(garritixContext.Mandant, beleg, garritixContext.ServiceCall);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return false;
            }
        }
    }
}
