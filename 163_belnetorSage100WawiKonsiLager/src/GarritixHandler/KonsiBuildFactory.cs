/*
 * Chooses the handler engine for a GARRITIX call from its list id and returns it initialized with
 * mandant, document, error collection and flags. When BuildEngineFactory.HasRVB() is true, the
 * handler created in the switch is not used itself. Only its full type name matters, and the
 * engine is instead created by reflection from a matching "...Paletten" class in the ".RENROZO"
 * assembly. The argument-free CreateBuildEngine overload relies on ReflectionHelper.Create. The
 * overload with arguments resolves the type and calls Activator.CreateInstance, so the
 * BelegPosition can reach the constructor.
 */
using System;
using System.Reflection;
using belnetor.Shared.Tools;
using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    /// <summary>
    /// Fabrik für BuildEngine
    /// </summary>
    public class KonsiBuildFactory
    {
        /// <summary>
        /// Liefert BuildEngine
        /// </summary>
        /// <param name="man">Mandantinstanz</param>
        /// <param name="garritixContext">Aufrufkontext</param>
        /// <param name="beleg">Original-Beleg</param>
        /// <param name="belegPosition">Position, bei Transformierung vom Original-Beleg</param>
        /// <param name="errors">Errorliste, wenn nicht <code>null</code>, dann <code>errors.Clear()</code> im Aufrufer machen</param>
        /// <param name="silent">Silent</param>
        /// <param name="garritixSupportsCancel">GarritixSupportsCancel</param>
        /// <returns></returns>
        public static IKonsiGarritixHandlerEngine GetBuildEngine(Mandant man, IGarritixContext garritixContext, Beleg beleg, BelegPosition belegPosition, ApplicationStateInfo errors, bool silent, bool garritixSupportsCancel)
        {
            // A null collection is replaced because the base Initialize throws on null errors. The
            // caller then reaches errors only through the engine's Errors.
            if (errors == null)
                errors = new ApplicationStateInfo();

            IKonsiGarritixHandlerEngine pBuild;
            IKonsiGarritixHandlerEngine build;
            // This array stays null for handlers built without arguments. For RVB it selects which
            // CreateBuildEngine overload is used.
            object[] constuctorPara = null;

            // Each GARRITIX list ID chooses a handler. Only the Referenzdiskriminierung and
            // transformation cases pass the position into the constructor.
            switch (garritixContext.ListId)
            {
                case GarritixDefinitionManager.GarritixListId.LagerjournalPositionDelete:// Lagerjournal: Löschen Position
                case GarritixDefinitionManager.GarritixListId.LagerjournalPositionReferenzumwandlungDelete:// Lagerjournal: Löschen Positionen
                    pBuild = new KonsiGarritixHandlerBelegDelete();
                    break;
                case GarritixDefinitionManager.GarritixListId.ReferenzdiskriminierungPositionDelete:// Lagerjournal: Löschen Position
                case GarritixDefinitionManager.GarritixListId.ReferenzdiskriminierungPositionReferenzumwandlungDelete:// Lagerjournal: Löschen Positionen
                    pBuild = new KonsiGarritixHandlerBelegDelete(belegPosition);
                    constuctorPara = new object[] { belegPosition };
                    break;
                case GarritixDefinitionManager.GarritixListId.ReferenzumwandlungSelectBelegposition:// Referenzumwandlung: Positionen angeklickt
                case GarritixDefinitionManager.GarritixListId.ReferenzdiskriminierungSelectBelegpositionen:
                    pBuild = new KonsiGarritixHandlerBelegTransform(belegPosition);
                    constuctorPara = new object[] { belegPosition };
                    break;
                case GarritixDefinitionManager.GarritixListId.BelegpositionLVInsert://LVInsert (technisch)
                case GarritixDefinitionManager.GarritixListId.BelegpositionStavInsert://StavInsert (technisch)
                    pBuild = new KonsiGarritixHandlerBelegBeforeSave();
                    break;
                case GarritixDefinitionManager.GarritixListId.BelegPositionLVSave://Beleg: Positionen: Mgt erfasst (technisch)
                case GarritixDefinitionManager.GarritixListId.BelegPositionStavSave://Beleg: Positionen: Stavable erfasst (technisch)
                    pBuild = new KonsiGarritixHandlerBelegSave();
                    break;
                default:
                    // An unmapped list id is logged and raised as NotImplementedException instead
                    // of returning null.
                    var msg = $"KonsiLager: {typeof(KonsiBuildFactory).Namespace}.GetBuildEngine für '{garritixContext.ListId}' nicht definiert.";
                    TraceLog.Logger.Information(msg);
                    throw new NotImplementedException(msg);
            }

            // With RVB, pBuild is never initialized or returned. It only supplies the class name.
            if ((BuildEngineFactory.HasRVB()))// RVB-Tornado
            {
                // The base assembly name always comes from KonsiGarritixHandlerBelegDelete's
                // assembly, whichever handler the switch chose.
                string sAssembly = Assembly.GetAssembly(typeof(KonsiGarritixHandlerBelegDelete)).GetName().Name;
                string sClassName = pBuild.GetType().FullName;
                string sAssemblyRVB = sAssembly + ".RENROZO";
                // Example: "X.KonsiLager.GarritixHandler.KonsiGarritixHandlerBelegDelete" in assembly "X"
                // becomes "X.RENROZO.KonsiLager.GarritixHandler.KonsiGarritixHandlerBelegDeletePaletten". This
                // only works when the namespace starts with the assembly name.
                string sClassNameRVB = sClassName?.Replace(sAssembly, sAssemblyRVB) + "Paletten";
                // Argument-free handlers go through ReflectionHelper.Create. The delete and
                // transform cases with a position need the overload with arguments.
                if (constuctorPara == null)
                    build = CreateBuildEngine(sAssemblyRVB, sClassNameRVB, false);
                else
                    build = CreateBuildEngine(sAssemblyRVB, sClassNameRVB, constuctorPara, false);
            }
            else
            {
                build = pBuild;
            }

            // Initialization always happens here, for the RVB engine or the default one. The base
            // Initialize throws ArgumentNullException for a null man or beleg.
            build?.Initialize(man, beleg, errors, silent, garritixSupportsCancel);

            return build;
        }
        private static IKonsiGarritixHandlerEngine CreateBuildEngine(string assemblyName, string className, bool silent)
        {
            try
            {
                // Example: assemblyName "Asm.RENROZO" and className "Asm.RENROZO.N.C" give
                // "Asm.RENROZO,Asm.RENROZO.N.C", with the assembly first.
                string strName = string.Join(",", new[] { assemblyName, className });

                object @object = ReflectionHelper.Create(strName);
                // With silent true a null object skips this check. It then fails the interface
                // test, and the catch block returns null.
                if (!silent && @object == null)
                    throw new ArgumentException("Failed to initialize '" + strName + "'");

                // An object that exists but does not implement IKonsiGarritixHandlerEngine is
                // rejected in every mode. In silent mode it becomes null.
                if (!(@object is IKonsiGarritixHandlerEngine engine))
                    throw new ArgumentException("'" + strName + "' does not implement interface '" +
                                                typeof(IKonsiGarritixHandlerEngine).Name + "'");

                return engine;
            }
            catch (Exception ex)
            {
                // Every failure is logged first. The silent flag then decides between rethrowing
                // the original exception and returning null.
                TraceLog.LogException(ex);
                if (!silent)
                    throw;

                return null;
            }
        }

        #region RVB
        //statische Methode Create(string) von ReflectionHelper liefert kein RVB-Ergebnis
        //insofern eigene
        private static IKonsiGarritixHandlerEngine CreateBuildEngine(string assemblyName, string className, object[] args, bool silent)
        {
            try
            {
                string strName = string.Join(",", new[] { assemblyName, className });

                // Resolving the type first gives a missing class its own "Can't load type" message
                // before any construction is attempted.
                Type type = ReflectionHelper.ResolveType(strName);
                if (type == null) throw new ArgumentException("Can't load type " + strName);

                // Activator.CreateInstance picks a public constructor matching args, here one
                // taking the BelegPosition. If none matches, it throws and the catch block handles
                // it.
                object @object = Activator.CreateInstance(type, args);
                if (!silent && @object == null)
                    throw new ArgumentException("Failed to initialize '" + strName + "'");

                if (!(@object is IKonsiGarritixHandlerEngine engine))
                    throw new ArgumentException("'" + strName + "' does not implement interface '" +
                                                typeof(IKonsiGarritixHandlerEngine).Name + "'");

                return engine;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                if (!silent)
                    throw;

                // Reached only when silent is true and a step above failed.
                return null;
            }
        }
        #endregion
    }
}
