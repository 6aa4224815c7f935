/*
 * Wraps five document-level GARRITIX properties and sorts availability managers by their concrete
 * type. AddGarritixProperty builds a wrapper for one name from a property bag, choosing the path
 * by the parameter's type code, and appends it to the inherited WrapperList. SetGarritixProperty
 * later looks that wrapper up by name and writes its value back to a bag, or removes the key when
 * no existing wrapper is found and removal is enabled. A name must therefore be added before it is
 * set, or the set step takes the removal branch. SplitManager distributes keyed managers into the
 * three typed dictionaries and creates each dictionary on first use.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
    using Renlarex.OfficeLine.Shared;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// GARRITIX container for document-level properties. Names lists the keys that are wrapped, and the
    /// three dictionaries hold availability managers grouped by concrete type.
    /// </summary>
    public class BelegGarritixContainer : GarritixContainerBase
    {
        public BelegGarritixContainer()
        { }

        /// <summary>
        /// Hands the property bag and class name to the base class, which owns the shared container
        /// state such as WrapperList.
        /// </summary>
        public BelegGarritixContainer(ParameterBag garritixProperties, string className)
            : base(garritixProperties, className)
        { }

        /// <summary>
        /// A new array is built on each call, so a caller that changes it does not affect later
        /// calls. Each string is used as a ParameterBag parameter name, so its spelling must match
        /// the key the bag holds exactly.
        /// </summary>
        public override string[] Names()
        {
            return new string[]
                       {
                           "abaVerfuegbarkeitIgnoreVerfuegbarkeit",
                           "belnetorIgnoreWarningVerfuegbarkeit",
                           "abaRefreshBelegerfassung",
                           "abaChangePosToLastTermin",
                           "abaVerfuegbarkeitVorlauftage"
                       };
        }

        /// <summary>
        /// Stays null until SplitManager meets the first manager of this type, so readers must
        /// handle null as well as an empty dictionary.
        /// </summary>
        public Dictionary<string, AbfVerfuegbarkeitManagerManager> VerfuegbarkeitManagerAbf { get; set; }

        /// <summary>
        /// Null until the first dummy manager is split in, like the other two dictionaries.
        /// </summary>
        public Dictionary<string, AbfVerfuegbarkeitManagerManagerDummy> VerfuegbarkeitManagerAbfDummy { get; set; }

        /// <summary>
        /// Null until the first batch manager is split in, like the other two dictionaries.
        /// </summary>
        public Dictionary<string, AbfVerfuegbarkeitChargenManagerManager> VerfuegbarkeitManagerAbfChargen { get; set; }

        /// <summary>
        /// Adds one wrapper per call. Nothing is added when an exception occurs, because the append
        /// is the last step inside the try block.
        /// </summary>
        internal override void AddGarritixProperty(string name, ParameterBag garritixProperties)
        {
            try
            {
                var paramType = garritixProperties.GetParameterType(name);

                GarritixPropertyWrapper wrapper;
                // Only Int16, Int32, Decimal, String and Object are accepted, so a bag entry of
                // another type, such as Boolean or DateTime, throws NotSupportedException. Every
                // accepted type reaches the same factory call. For Object the inner switch on name
                // has only a default case, so no name is handled differently.
                switch (paramType)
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
                            default:
                                wrapper = GarritixPropertyWrapperList.CreateGarritixPropertyWrapper(name, garritixProperties);
                                break;
                        }
                        break;
                    default:
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", paramType));
                }

                // Adding the same name twice leaves two wrappers, and SetGarritixProperty uses
                // only the first one it finds with that name.
                WrapperList.Add(wrapper);
            }
            catch (Exception ex)
            {
                // Logs the exception and rethrows it with a bare throw, so callers still see the
                // original exception and stack trace.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// The choice of path depends on the wrapper's own type code, not on the bag's. Every
        /// supported code hands the whole WrapperList to the list helper, together with the removal
        /// setting.
        /// </summary>
        internal override void SetGarritixProperty(string name, ParameterBag garritixProperties)
        {
            try
            {
                var wrapper = WrapperList.FirstOrDefault(p => p.Name == name);
                // A wrapper that is absent or whose Exists is false counts as missing. The bag is
                // then changed only when removeMissingProps is true and the bag holds the key;
                // otherwise it is left as it was.
                if (wrapper == null || !wrapper.Exists)
                {
                    if (this.removeMissingProps && garritixProperties.ExistParameter(name))
                        garritixProperties.RemoveParameter(name);
                }
                else
                {
                    switch (wrapper.TypeCode)
                    {
                        case TypeCode.Int16:
                        case TypeCode.Int32:
                        case TypeCode.Decimal:
                        case TypeCode.String:
                            GarritixPropertyWrapperList.SetGarritixProperty(this.WrapperList, name, garritixProperties, this.removeMissingProps);
                            break;
                        case TypeCode.Object:
                            switch (name)
                            {
                                default:
                                    GarritixPropertyWrapperList.SetGarritixProperty(this.WrapperList, name, garritixProperties, this.removeMissingProps);
                                    break;
                            }
                            break;
                        default:
                            throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", wrapper.TypeCode));
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// When true, SetGarritixProperty drops bag keys that have no existing wrapper and passes
        /// the same choice to the list helper. It starts as false.
        /// </summary>
        private bool removeMissingProps = false;

        /// <summary>
        /// A null dictionary returns at once, and null values are skipped. The type tests run in
        /// the order shown, so a value that matches more than one type lands in the first matching
        /// dictionary. Example: keys A (dummy) and B (batch manager) fill
        /// VerfuegbarkeitManagerAbfDummy and VerfuegbarkeitManagerAbfChargen and leave
        /// VerfuegbarkeitManagerAbf null.
        /// </summary>
        private void SplitManager(Dictionary<string, IAbfVerfuegbarkeitManager> managers)
        {
            if (managers == null)
                return;

            foreach (var manager in managers)
            {
                if (manager.Value == null)
                    continue;

                if (manager.Value is AbfVerfuegbarkeitManagerManager manMan)
                {
                    if (VerfuegbarkeitManagerAbf == null)
                        VerfuegbarkeitManagerAbf = new Dictionary<string, AbfVerfuegbarkeitManagerManager>();
                    // Dictionary.Add throws ArgumentException for a key already stored. Because
                    // the dictionaries persist between calls, a second call with the same key
                    // fails, and entries added before the throw stay in place.
                    VerfuegbarkeitManagerAbf.Add(manager.Key, manMan);
                    continue;
                }

                if (manager.Value is AbfVerfuegbarkeitManagerManagerDummy dummyMan)
                {
                    if (VerfuegbarkeitManagerAbfDummy == null)
                        VerfuegbarkeitManagerAbfDummy = new Dictionary<string, AbfVerfuegbarkeitManagerManagerDummy>();
                    VerfuegbarkeitManagerAbfDummy.Add(manager.Key, dummyMan);
                    continue;
                }

                if (manager.Value is AbfVerfuegbarkeitChargenManagerManager managerChargenMan)
                {
                    if (VerfuegbarkeitManagerAbfChargen == null)
                        VerfuegbarkeitManagerAbfChargen = new Dictionary<string, AbfVerfuegbarkeitChargenManagerManager>();
                    VerfuegbarkeitManagerAbfChargen.Add(manager.Key, managerChargenMan);
                    continue;
                }

                // A manager of any other type stops the loop here, and the entries already
                // distributed are kept.
                throw new NotSupportedException("VerfuegarbeitkeitManager-Typ '" + manager.Value.GetType().Name + "' nicht unterstützt.");
            }
        }
    }
}
