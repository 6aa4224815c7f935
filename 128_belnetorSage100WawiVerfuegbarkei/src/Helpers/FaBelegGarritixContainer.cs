/*
 * Packs the listed values out of a ParameterBag and writes them back, along the same
 * CreateContainer and FillGarritixProperties path as the other containers. Scalar values and
 * unlisted objects are held in generic wrappers. The manager dictionary is split by the runtime
 * type of its values into one dictionary of PpsVerfuegbarkeitManager and one of
 * PpsVerfuegbarkeitManagerDummy. On write-back the two are merged into a newly built
 * IPpsVerfuegbarkeitManager dictionary. The bag therefore receives a new dictionary built from
 * whatever the typed properties hold at that time, not the one it held before.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
	/// <summary>
	/// Besonderer Helfer für Proxyobjekte, welche serialisiert die Schnittstelle zur "aOLVerfuegbarkeit.dll" überqueren müssen.
	/// </summary>
	public class FaBelegGarritixContainer : GarritixContainerBase
    {
        /// <summary>
        /// Leaves the wrapper list empty until CreateContainer is called with a bag.
        /// </summary>
        public FaBelegGarritixContainer()
        {

        }

        public FaBelegGarritixContainer(ParameterBag garritixProperties, string className) 
            : base (garritixProperties, className)
        {
        }

        /// <summary>
        /// While false, names that were never packed keep their bag entry. When true, that entry is
        /// removed, and the flag is also handed to the shared scalar write-back.
        /// </summary>
        private bool removeMissingProps = false;

        /// <summary>
        /// Only names found in the bag at packing time get a wrapper, and both directions visit
        /// them in this order.
        /// </summary>
        public override string[] Names()
        {
            return new string[] {    "abaVerfuegbarkeitIgnoreVerfuegbarkeit", 
                                                "abaVerfuegbarkeitEinlasten",
                                                "abaVerfuegbarkeitManager"
                              };
        }

        /// <summary>
        /// Called once for each listed name present in the bag. A type code other than the five
        /// handled throws NotSupportedException, which is logged and rethrown.
        /// </summary>
        internal override void AddGarritixProperty(string name, ParameterBag garritixProperties)
        {
            try
            {
                TypeCode propType = garritixProperties.GetParameterType(name);

                GarritixPropertyWrapper wrapper;

                switch (propType)
                {
                    case TypeCode.Int16:
                    case TypeCode.Int32:
                    case TypeCode.Decimal:
                    case TypeCode.String:
                        wrapper = GarritixPropertyWrapperList.CreateGarritixPropertyWrapper(name, garritixProperties);
                        break;
                    case TypeCode.Object:
                        switch (name)
                        {
                            case "abaVerfuegbarkeitManager":
                                // A value of another type throws InvalidCastException. A null
                                // passes through, and SplitManager ignores it.
                                var managers = (Dictionary<string, IPpsVerfuegbarkeitManager>)garritixProperties.ObjectValues[name];
                                SplitManager(managers);
                                // The marker value is set even for a null dictionary, so
                                // write-back always rebuilds from the typed dictionaries; if both
                                // are still null, that yields null again.
                                wrapper = new GarritixPropertyObjectWrapper(name, "dummy");
                                break;
                            default:
                                wrapper = GarritixPropertyWrapperList.CreateGarritixPropertyWrapper(name, garritixProperties);
                                break;
                        }
                        break;
                    default:
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", propType));
                }

                WrapperList.Add(wrapper);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Called for every listed name. Names without an existing wrapper are skipped, or removed
        /// from the bag when removeMissingProps is true.
        /// </summary>
        internal override void SetGarritixProperty(string name, ParameterBag garritixProperties)
        {
            try
            {
                var garritixProperty = WrapperList.FirstOrDefault(p => p.Name == name);

                if (garritixProperty == null || !garritixProperty.Exists)
                {
                    if (removeMissingProps)
                    {
                        if (garritixProperties.ExistParameter(name))
                            garritixProperties.RemoveParameter(name);
                    }

                    return;
                }

                switch (garritixProperty.TypeCode)
                {
                    case TypeCode.Int16:
                    case TypeCode.Int32:
                    case TypeCode.Decimal:
                    case TypeCode.String:
                        GarritixPropertyWrapperList.SetGarritixProperty(WrapperList, name, garritixProperties, removeMissingProps);
                        break;
                    case TypeCode.Object:
                        object objectValue = null;
                        switch (name)
                        {
                            case "abaVerfuegbarkeitManager":
                                // The marker wrapper always carries a value, so this branch runs
                                // whenever the manager name was packed.
                                if (garritixProperty.HasValue())
                                {
                                    var wrapper = garritixProperty as GarritixPropertyObjectWrapper;
                                    if (wrapper != null)
                                    {
                                        objectValue = CombineManager();
                                    }
                                    else
                                    {
                                        objectValue = CombineManager();
                                    }
                                }
                                // Overwrites the bag entry with the merged copy, or with null.
                                garritixProperties.ObjectValues[name] = objectValue;

                                break;
                            default:
                                GarritixPropertyWrapperList.SetGarritixProperty(WrapperList, name, garritixProperties, removeMissingProps);
                                break;
                        }
                        break;
                    default:
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", garritixProperty.TypeCode));
                }

                
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Keyed like the original dictionary. Each key with a non-null manager lands in one of
        /// these two dictionaries.
        /// </summary>
        public Dictionary<string, PpsVerfuegbarkeitManager> VerfuegbarkeitManagerPps { get; set; }

        public Dictionary<string, PpsVerfuegbarkeitManagerDummy> VerfuegbarkeitManagerPpsDummy { get; set; }

        /// <summary>
        /// Files each non-null manager under its key in the typed dictionary matching its type,
        /// creating that dictionary on first use. Entries with a null manager are dropped and do
        /// not come back; for example, {A: null, B: a PpsVerfuegbarkeitManager} returns as {B}. A
        /// manager of any other type throws NotSupportedException. Dictionary.Add throws
        /// ArgumentException if the key is already present, for example when one instance packs a
        /// second bag.
        /// </summary>
        private void SplitManager(Dictionary<string, IPpsVerfuegbarkeitManager> managers)
        {
            if (managers == null)
                return;

            foreach (var down in managers)
            {
                var manager = down.Value;

                if (manager != null)
                {
                    if (manager is PpsVerfuegbarkeitManager)
                    {
                        if (VerfuegbarkeitManagerPps == null)
                            VerfuegbarkeitManagerPps = new Dictionary<string, PpsVerfuegbarkeitManager>();

                        VerfuegbarkeitManagerPps.Add(down.Key, manager as PpsVerfuegbarkeitManager);

                        continue;
                    }

                    if (manager is PpsVerfuegbarkeitManagerDummy)
                    {
                        if (VerfuegbarkeitManagerPpsDummy == null)
                            VerfuegbarkeitManagerPpsDummy = new Dictionary<string, PpsVerfuegbarkeitManagerDummy>();

                        VerfuegbarkeitManagerPpsDummy.Add(down.Key, manager as PpsVerfuegbarkeitManagerDummy);

                        continue;
                    }

                    throw new NotSupportedException("VerfuegarbeitkeitManager-Typ '" + manager.GetType().Name + "' nicht unterstützt.");
                }
            }
        }

        private Dictionary<string, IPpsVerfuegbarkeitManager> CombineManager()
        {
            // An empty source dictionary, or one holding only null managers, leaves both typed
            // dictionaries null, so it comes back as null rather than as an empty dictionary.
            if (VerfuegbarkeitManagerPps == null && VerfuegbarkeitManagerPpsDummy == null)
                return null;

            // Real managers are added before dummy ones. A key present in both typed dictionaries
            // makes the second Add throw ArgumentException.
            Dictionary<string, IPpsVerfuegbarkeitManager> managers = new Dictionary<string, IPpsVerfuegbarkeitManager>();

            if (VerfuegbarkeitManagerPps != null)
            {
                foreach (var manager in VerfuegbarkeitManagerPps)
                    managers.Add(manager.Key, (IPpsVerfuegbarkeitManager)manager.Value);
            }

            if (VerfuegbarkeitManagerPpsDummy != null)
            {
                foreach (var manager in VerfuegbarkeitManagerPpsDummy)
                    managers.Add(manager.Key, (IPpsVerfuegbarkeitManager)manager.Value);
            }

            return managers;
        }
    }
}
