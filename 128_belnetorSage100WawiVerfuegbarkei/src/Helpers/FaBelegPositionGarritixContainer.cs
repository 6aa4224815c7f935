/*
 * Names lists five parameter names, and AddGarritixProperty creates a wrapper for a name in the
 * inherited WrapperList when the bag reports a supported type. SetGarritixProperty later looks up
 * that wrapper and writes the name through GarritixPropertyWrapperList.SetGarritixProperty,
 * passing removeMissingProps. Add must run for a name before Set, because Set silently returns for
 * a name with no wrapper. Both methods accept Int16, Int32, Decimal, String and Object. Any other
 * type throws NotSupportedException after logging.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
    public class FaBelegPositionGarritixContainer : GarritixContainerBase
    {
        /// <summary>
        /// Nothing in this class sets this to true, so SetGarritixProperty never removes parameters that
        /// are absent from the layout.
        /// </summary>
        private bool removeMissingProps = false;

        public FaBelegPositionGarritixContainer()
        {
        }

        public FaBelegPositionGarritixContainer(ParameterBag garritixProperties, string className)
            : base(garritixProperties, className)
        {
        }

        /// <summary>
        /// A new array is built on each call, so a caller that changes it does not affect later
        /// calls.
        /// </summary>
        public override string[] Names()
        {
            return new string[]
                {
                    "abaVerfuegbarkeitBedarfsDeckerRef",
                    "abaVerfuegbarkeitBedarfsterminLoaded",
                    "abaVerfuegbarkeitFertigungmengeOffen",
                    "abaVerfuegbarkeitFertigungmengeLoaded",
                    "abaVerfuegbarkeitInitialized"
                };
        }

        internal override void AddGarritixProperty(string name, ParameterBag garritixProperties)
        {
            try
            {
                // All five accepted types create the same wrapper; the split into cases changes
                // nothing in the result.
                switch (garritixProperties.GetParameterType(name))
                {
                    case TypeCode.Int16:
                    case TypeCode.Int32:
                    case TypeCode.Decimal:
                    case TypeCode.String:
                        WrapperList.Add(GarritixPropertyWrapperList.CreateGarritixPropertyWrapper(name, garritixProperties));
                        break;
                    case TypeCode.Object:
                        // This inner switch has only a default branch, so every Object-typed name
                        // is wrapped the same way as the scalar types.
                        switch (name)
                        {
                            default:
                                WrapperList.Add(GarritixPropertyWrapperList.CreateGarritixPropertyWrapper(name, garritixProperties));
                                break;
                        }
                        break;
                    default:
                        // Other types, such as Boolean or DateTime, end here. The exception is
                        // logged and rethrown, so the caller receives it.
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", garritixProperties.GetParameterType(name)));
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        internal override void SetGarritixProperty(string name, ParameterBag garritixProperties)
        {
            try
            {
                // The match is exact and case-sensitive. If a name was added twice, the first
                // wrapper in the list is used.
                GarritixPropertyWrapper prop = WrapperList.FirstOrDefault(p => p.Name == name);
                // A wrapper whose Exists is false is treated like a missing one, and nothing is
                // written for that name.
                if (prop == null || prop.Exists == false)
                {
                    if (removeMissingProps == true)
                    {
                        // Nicht im Layout vorhandene Properties ggf. löschen
                        if (garritixProperties.ExistParameter(name))
                            garritixProperties.RemoveParameter(name);
                    }
                    return;
                }

                // This accepts the same set of types as AddGarritixProperty, so both switches must be
                // changed together.
                switch (prop.TypeCode)
                {
                    case TypeCode.Int16:
                    case TypeCode.Int32:
                    case TypeCode.Decimal:
                    case TypeCode.String:
                        // removeMissingProps is passed on unchanged, so the helper also receives
                        // false.
                        GarritixPropertyWrapperList.SetGarritixProperty(WrapperList, name, garritixProperties, removeMissingProps);
                        break;
                    case TypeCode.Object:
                        switch (name)
                        {
                            default:
                                GarritixPropertyWrapperList.SetGarritixProperty(WrapperList, name, garritixProperties, removeMissingProps);
                                break;
                        }
                        break;
                    default:
                        // Any wrapper TypeCode outside the accepted set throws here and is logged
                        // by the catch below.
                        throw new NotSupportedException(string.Format("Der Typ '{0}' wird für eine GarritixProperty nicht unterstützt.", prop.TypeCode));
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
