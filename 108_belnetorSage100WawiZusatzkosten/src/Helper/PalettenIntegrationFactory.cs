/*
 * Builds pallet components from a separate assembly by name with ObjectFactory.Create and casts
 * each result to its interface. A null result becomes an OfficeLineException, and any exception is
 * logged through TraceLog and rethrown with "throw;", so callers still see the original error. The
 * dummy manager path runs GetDummyPalettenManager, then CreatePalettenManager, then
 * CreateBehaviourConfig, then the behaviour data provider. Its result is cached in the position's
 * GARRITIXProperties bag under the key "belnetorZusatzkostenDummyPalettenManager", and
 * RemoveDummyPalettenManager clears the same key. While that entry exists, every call for that
 * position returns the same manager instance.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.OfficeLine.Integration;
using Renlarex.OfficeLine.Engine; 
using belnetor.OfficeLine.Integration.Paletten;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Shared;
using System;
using belnetor.Sage100.Integration;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    public static class PalettenIntegrationFactory
    {
        /// <summary>
        /// Creates a new IBasicFunctions object on every call and asks it for a manager bound to
        /// the given document, so nothing is cached here, unlike the dummy manager.
        /// </summary>
        public static IPalettenManager GetPalettenManager(Mandant man, Beleg beleg)
        {
            // Every factory in this class uses the same text before the comma, so only the part
            // after it selects which component is created.
            string objectName = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions";

            try
            {
                var obj = ObjectFactory.Create(objectName);

                if (obj == null)
                    throw new OfficeLineException("Palettenmanager initialisieren fehlgeschlagen.");

                // A direct cast, so an object that does not implement the interface raises
                // InvalidCastException, which the catch below logs and rethrows.
                IBasicFunctions bf = (IBasicFunctions)obj;

                IPalettenManager palettenMan = bf.GetPalettenManager4AbfBeleg(man, beleg);

                return palettenMan;
            }
            catch (Exception ex)
            {
                // Logging happens at each level that catches, so an error that passes through
                // several of these methods is written to the log once per level.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns a new provider instance on each call; no arguments are passed to the created
        /// object.
        /// </summary>
        public static IPalettenDataProvider CreatePalettenDataProvider()
        {
            string objectName = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider";

            // Stays null only until the cast succeeds, because every failure path rethrows, so a
            // null is never returned.
            IPalettenDataProvider ret = null;

            try
            {
                var obj = ObjectFactory.Create(objectName);

                if (obj == null)
                    throw new OfficeLineException("DataProvider der Palette initialisieren fehlgeschlagen.");

                ret = (IPalettenDataProvider)obj;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }


            return ret;
        }


        /// <summary>
        /// Same create, check and cast pattern as CreatePalettenDataProvider, for the position
        /// reference provider.
        /// </summary>
        public static IPalPosReferenceDataProvider CreatePalPosReferenceDataProvider()
        {
            string objectName = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalPosReferenceDataProvider";

            IPalPosReferenceDataProvider ret = null;

            try
            {
                var obj = ObjectFactory.Create(objectName);

                if (obj == null)
                    throw new OfficeLineException("PalPosReferenceDataProvider der Palette initialisieren fehlgeschlagen.");

                ret = (IPalPosReferenceDataProvider)obj;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }


            return ret;
        }



        /// <summary>
        /// Passes the arguments straight through to a freshly created data provider. The target
        /// Kennzeichen moves from its place in this signature to the last argument of Create, and
        /// the errors object collects whatever the provider reports.
        /// </summary>
        public static BehaviorConfiguration CreateBehaviourConfig(Mandant man,
                                                                TrackingEventType eventType,
                                                                string actionKennzeichen,
                                                                ApplicationStateInfo errors,
                                                                string actionKennzeichenZiel)
        {
            IBehaviourConfigurationDataProvider dataProvider = CreateBehaviourConfigDataProvider();
            BehaviorConfiguration ret = dataProvider.Create(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel);

            return ret;
        }

        /// <summary>
        /// Private because callers only need the resulting configuration, not the provider.
        /// </summary>
        private static IBehaviourConfigurationDataProvider CreateBehaviourConfigDataProvider()
        {
            string objectName = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BehaviourConfigurationDataProvider";

            IBehaviourConfigurationDataProvider ret = null;

            try
            {
                var obj = ObjectFactory.Create(objectName);

                if (obj == null)
                    throw new OfficeLineException("DataProvider der BehaviourConfiguration initialisieren fehlgeschlagen.");

                ret = (IBehaviourConfigurationDataProvider)obj;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

            return ret;
        }

        /// <summary>
        /// Liefert den Dummy-PalettenManager, der keine Auswirkungen auf mandantenspezifische Einstellungen hat.
        /// </summary>
        public static IPalettenManager GetDummyPalettenManager(Mandant man, BelegPosition pos)
        {
            // Both checks run before the try, so a null argument throws ArgumentNullException
            // without being logged.
            if (man == null)
                throw new ArgumentNullException("man");

            if (pos == null)
                throw new ArgumentNullException("pos");

            try
            {
                // Creates the bag lazily so there is a place to store the cached manager; as a
                // side effect, the position keeps this bag even if creation later fails.
                if (pos.GARRITIXProperties == null)
                    pos.GARRITIXProperties = new ParameterBag();

                // Cache hit: returns the stored object without building a new one. Anything else
                // stored under this key fails the cast, and that error is logged and rethrown.
                if (pos.GARRITIXProperties.ExistParameter("belnetorZusatzkostenDummyPalettenManager"))
                    return (IPalettenManager)pos.GARRITIXProperties.ObjectValues["belnetorZusatzkostenDummyPalettenManager"];

                TrackingEventType trackingEventType;

                // A local collector, so messages recorded during creation are not handed back to
                // the caller.
                ApplicationStateInfo errors = new ApplicationStateInfo();

                // Positions with entry mode ErfDecimalOnly_1 are treated as pallet positions
                // (TransferPositionAsPalPos); every other entry mode, for example a plain quantity
                // entry, gets TransferReferenceAsPallet.
                if (pos.Erfassungsart == Position.ErfDecimalOnly_1)
                    trackingEventType = TrackingEventType.TransferPositionAsPalPos;
                else
                    trackingEventType = TrackingEventType.TransferReferenceAsPallet;

                // Empty Kennzeichen for source and target, DummyManager as the causing type, empty
                // detail, causing id 0, empty machine id, and silentMode false.
                IPalettenManager palettenMan = CreatePalettenManager(
                        man,
                        trackingEventType,
                        "",
                        "",
                        errors,
                        TrackingEventType.DummyManager,
                        "",
                        0,
                        "",
                        false);

                // A null manager is turned into an exception here, so nothing is cached and the
                // next call tries again.
                if (palettenMan == null)
                    throw new OfficeLineException("Palettenmanager initialisieren fehlgeschlagen.");

                // Must be set before the manager is cached, so every caller of this line gets the
                // same manager with GARRITIX switched off.
                palettenMan.IgnoreGARRITIX = true; //Keine GARRITIX für den Dummy-PalManager ausführen.


                // Storing the manager makes later calls for this position hit the cache check
                // above until RemoveDummyPalettenManager clears the key.
                pos.GARRITIXProperties.ObjectValues["belnetorZusatzkostenDummyPalettenManager"] = palettenMan;

                return palettenMan;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Entferne dem vom dieser Datei erzeugten Dummy-PalettenManager
        /// </summary>
        public static void RemoveDummyPalettenManager(Mandant man, BelegPosition pos)
        {
            if (man == null)
                throw new ArgumentNullException("man");

            if (pos == null)
                throw new ArgumentNullException("pos");

            try
            {
                // With no bag nothing can be cached, so the method returns without creating one.
                if (pos.GARRITIXProperties == null)
                    return;

                if (pos.GARRITIXProperties.ExistParameter("belnetorZusatzkostenDummyPalettenManager"))
                {
                    IPalettenManager palettenMan = null;

                    try //Typ prüfen, Dummy?
                    {
                        palettenMan = (IPalettenManager)pos.GARRITIXProperties.ObjectValues["belnetorZusatzkostenDummyPalettenManager"];
                    }
                    catch
                    {
                        //kein Dummp-PalMan
                    }

                    palettenMan = null;
                    // Only the bag entry is removed; no method is called on the manager itself,
                    // and the next GetDummyPalettenManager call for this position builds a new
                    // one.
                    pos.GARRITIXProperties.RemoveParameter("belnetorZusatzkostenDummyPalettenManager");
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }

        /// <param name="eventType">Aktion, bei der ein PalManager benötigt wird. EventTyp "DummyManager" löst gezielt einen 
        /// Dummy-PalManager aus, der keine Auswirkungen auf bestehende mandantenspezifische Einstellungen hat!</param>
        /// <param name="actionKennzeichen">aktuelles Kennzeichen (Quelle).</param>
        /// <param name="actionKennzeichenZiel">aktuelles Kennzeichen (Ziel).</param>
        private static IPalettenManager CreatePalettenManager(Mandant man,
                                                            TrackingEventType eventType,
                                                            string actionKennzeichen,
                                                            string actionKennzeichenZiel,
                                                            ApplicationStateInfo errors,
                                                            TrackingEventType verursacheTyp,
                                                            string verursacheTypDetaliert,
                                                            long verursacheId,
                                                            string mashineId,
                                                            bool silentMode
                                                                )
        {
            // Builds the behaviour configuration first, because it is one of the values passed
            // when the manager is created.
            string objectName = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManager";

            try
            {
                // The same errors object is handed on, so messages from the configuration step end
                // up where the caller looks.
                BehaviorConfiguration behaveConfig = CreateBehaviourConfig(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel);

                // The array is positional, so its order (Mandant, configuration, causing type,
                // detail, id, machine id, silent flag) must fit a constructor of the created type.
                var obj = ObjectFactory.Create(objectName,
                                                new object[] {
                                                    man, 
                                                    behaveConfig,
                                                    verursacheTyp,
                                                    verursacheTypDetaliert,
                                                    verursacheId,
                                                    mashineId,
                                                    silentMode
                                                }
                                              );

                // A null result means no manager could be created and is turned into an exception,
                // so the caller never receives null.
                if (obj == null)
                    throw new OfficeLineException("PalettenManager initialisieren fehlgeschlagen.");

                IPalettenManager palettenMan = (IPalettenManager)obj;

                return palettenMan;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
