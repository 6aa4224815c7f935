/*
 * Packs the values listed in Names() out of a ParameterBag and later writes them back. The base
 * class calls AddGarritixProperty for each listed name found in the bag, then calls
 * SetGarritixProperty for every listed name. Int16, Int32, Decimal, String and unlisted object
 * values are copied into generic wrappers. The BedarfsDecker, the request, both reference items
 * and ReservedVerfuegbareChargen are moved into typed properties instead, and the wrapper list
 * only records that the name was packed. On write-back those names are answered from whatever the
 * typed properties hold at that moment, so callers can replace them between packing and unpacking.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Helpers
{
	/// <summary>
	/// Beosnderer Helper für Proxrammobjekte, welche an der Schnittstelle zur "aOLVerfuegbarkeit.dll" verwendet werden
	/// Hintergründe sind eigentlich nur, dass die DCMs einige Typen gar nicht oder nicht so packen.
	/// Das betrifft in erster Linie die Menge2Reduce / Prognosedendaten Auffüllung und ähnliche Objekte.
	/// </summary>
	public class BelegPositionGarritixContainer : GarritixContainerBase
	{
        /// <summary>
        /// Leaves the wrapper list empty, so CreateContainer must be called with a bag before
        /// FillGarritixProperties has anything to write back.
        /// </summary>
        public BelegPositionGarritixContainer()
        {

        }

        /// <summary>
        /// Packs the listed properties of the bag straight away via the base constructor, so the
        /// subclass's Names() and AddGarritixProperty already run before this constructor body.
        /// </summary>
        public BelegPositionGarritixContainer(ParameterBag garritixProperties, string className) : base(garritixProperties, className)
        {
        }

        /// <summary>
        /// While false, a name that was never packed, or whose wrapper is not marked as existing,
        /// is skipped and its bag entry stays as it is. When true, that entry is removed from the
        /// bag instead. The flag is also handed on to the shared scalar write-back.
        /// </summary>
        private bool removeMissingProps = false;

        /// <summary>
        /// Only names found in the bag at packing time get a wrapper, and both directions visit the
        /// names in this order.
        /// </summary>
        public override string[] Names()
        {
                return new string[] 
                   {
                    "BelnetorVerfuegbarkeitArtikelBestellArtikel",
                    "BelnetorVerfuegbarkeitArtikelFertigungArtikel",
                    "abaVerfuegbarkeitArtikelNachlieferung"    ,
                    "abaVerfuegbarkeitFixterminGeaendert"      ,
                    "abaVerfuegbarkeitBelPosHinweistext"       ,
                    "abaVerfuegbarkeitInfotextSpezial"         ,
                    "abaVerfuegbarkeitBedarfsDeckerRef"        ,
                    "abaVerfuegbarkeitBedarfsDeckerRefLoad"    ,
                    "abaVerfuegbarkeitBedarfsDecker"           , 
                    "abaVerfuegbarkeitVorgangDetails"          ,
                    "abaVerfuegbarkeitReservedVerfuegbareChargen"     , 
                    "abaVerfuegbarkeitMengeBasisLoaded"	               ,
                    "abaVerfuegbarkeitMengeBestelltOffen"	          , 
                    "abaVerfuegbarkeitLieferterminLoaded"	          , 
                    "abaVerfuegbarkeitInitialized"	                  , 
                    "abaVerfuegbarkeitSplittedPos"	                  , 
                    "abaVerfuegbarkeitBedarfsdeckerRequest"           ,
                    "belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"   ,
                    "belnetorVerfuegbarkeitBedarfsdeckerLiefertermin"   , 
                    "abaVerfuegbarkeitTestText"  
                 };
               
        }

        /// <summary>
        /// Set on packing from the request entry, even when that entry is null. Write-back returns
        /// it as it stands then.
        /// </summary>
        public BedarfsDeckerRequest BedarfsDeckerRequest { get; set; }
        /// <summary>
        /// SplitBedarfsDecker fills at most one of these four per call. CombineBedarfsDecker
        /// returns the first non-null one in the order DispoStapel, FaStapel, Ek, Fa.
        /// </summary>
        public BedarfsDeckerDispoStapel BedarfsDeckerDispoStapel { get; set; }
        public BedarfsDeckerFaStapel BedarfsDeckerFaStapel { get; set; }
        public BedarfsDeckerEk BedarfsDeckerEk { get; set; }
        public BedarfsDeckerFa BedarfsDeckerFa { get; set; }

        /// <summary>
        /// Ref, RefLoad and ReservedVerfuegbareChargen are taken by cast from the bag's object
        /// values and written back unchanged, so a null in the bag comes back as null.
        /// </summary>
        public BedarfsDeckerRefItem BedarfsDeckerRef { get; set; }

        public BedarfsDeckerRefItem BedarfsDeckerRefLoad { get; set; }

        public MengePositionItemCollection ReservedVerfuegbareChargen { get; set; }


        /// <summary>
        /// Called from CreateContainer once for each listed name present in the bag, and it
        /// dispatches on the type the bag reports for that name. Any type code other than the five
        /// handled here, such as Boolean or DateTime, throws NotSupportedException, which is logged
        /// and rethrown. Each call appends one wrapper, so packing twice into one instance leaves
        /// duplicates, and write-back only finds the first of them.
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
                            case "abaVerfuegbarkeitBedarfsDecker":
                                // The cast throws InvalidCastException if the stored object is not
                                // an IBedarfsDecker. A null passes through and leaves all four
                                // typed properties untouched.
                                var bedarfsDecker = (IBedarfsDecker)garritixProperties.ObjectValues[name];
                                SplitBedarfsDecker(bedarfsDecker);

                                // The "dummy" value only makes HasValue() true, so that
                                // SetGarritixProperty later rebuilds the value from the typed fields;
                                // the text itself is never read back.
                                wrapper = new GarritixPropertyObjectWrapper(name, bedarfsDecker == null ? null : "dummy");
                                break;
                            case "abaVerfuegbarkeitBedarfsdeckerRequest":
                                // Unlike the BedarfsDecker case, the marker value is set even for
                                // a null request, so write-back always reads the property,
                                // whatever it holds.
                                BedarfsDeckerRequest = (BedarfsDeckerRequest)garritixProperties.ObjectValues[name];
                                wrapper = new GarritixPropertyObjectWrapper(name, "dummy");
                                break;
                            // Same pattern as the request: the value moves into its property, and
                            // the wrapper only shows that the name was present.
                            case "abaVerfuegbarkeitBedarfsDeckerRef":
                                BedarfsDeckerRef = (BedarfsDeckerRefItem)garritixProperties.ObjectValues[name];
                                wrapper = new GarritixPropertyObjectWrapper(name, "dummy");
                                break;
                            case "abaVerfuegbarkeitBedarfsDeckerRefLoad":
                                BedarfsDeckerRefLoad = (BedarfsDeckerRefItem)garritixProperties.ObjectValues[name];
                                wrapper = new GarritixPropertyObjectWrapper(name, "dummy");
                                break;
                            case "abaVerfuegbarkeitReservedVerfuegbareChargen":
                                ReservedVerfuegbareChargen = (MengePositionItemCollection)garritixProperties.ObjectValues[name];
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

                // Every case appends a wrapper, because SetGarritixProperty looks names up in this
                // list and skips any name it cannot find there.
                WrapperList.Add(wrapper);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Called from FillGarritixProperties for every listed name, including names that were
        /// never packed. Scalar names go to the shared write-back, which repeats the lookup. The
        /// object names handled here always overwrite their bag entry, with null when the wrapper
        /// carries no value.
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

                // Dispatches on the type recorded in the wrapper at packing time, not on what the
                // bag reports now.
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
                                    // Only this name can hold a null marker, so a BedarfsDecker
                                    // that was null when packed comes back as null. Example:
                                    // packing a BedarfsDeckerEk fills BedarfsDeckerEk, and
                                    // unpacking returns that object. If DispoStapel or FaStapel is
                                    // set in between, unpacking returns that one instead, because
                                    // it is checked earlier.
                                    case "abaVerfuegbarkeitBedarfsDecker":
                                        if (garritixProperty.HasValue())
                                        {
                                            // Throws NotSupportedException if all four typed
                                            // properties were cleared after packing.
                                            objectValue = CombineBedarfsDecker();
                                        }

                                        garritixProperties.ObjectValues[name] = objectValue;
                                        break;
                                    case "abaVerfuegbarkeitBedarfsdeckerRequest":
                                        if (garritixProperty.HasValue())
                                            objectValue = BedarfsDeckerRequest;

                                        garritixProperties.ObjectValues[name] = objectValue;
                                        break;
                                    case "abaVerfuegbarkeitBedarfsDeckerRef":
                                    case "abaVerfuegbarkeitBedarfsDeckerRefLoad":
                                        if (garritixProperty.HasValue())
                                        {
                                            // The shared case picks the property that matches the
                                            // name, so each name gets its own item back.
                                            if (name == "abaVerfuegbarkeitBedarfsDeckerRef")
                                                objectValue = BedarfsDeckerRef;
                                            else
                                                objectValue = BedarfsDeckerRefLoad;
                                            // nur den Container zurück
                                        }
                                        garritixProperties.ObjectValues[name] = objectValue;
                                        break;
                                    case "abaVerfuegbarkeitReservedVerfuegbareChargen":
                                        if (garritixProperty.HasValue())
                                            objectValue = ReservedVerfuegbareChargen;

                                        garritixProperties.ObjectValues[name] = objectValue;
                                        break;
                                    // The generic write-back returns the same object reference
                                    // that was read at packing time.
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
        /// Stores the decker in the first typed property whose type it matches and returns. The
        /// checks run in the order CombineBedarfsDecker reads them, so an object matching two of
        /// the types goes to the earlier one. A null does nothing, and a type matching none of the
        /// four throws NotSupportedException during packing. Properties filled by an earlier call
        /// are not cleared, so packing twice with different types leaves two of them set.
        /// </summary>
        private void SplitBedarfsDecker(IBedarfsDecker decker)
        {
            if (decker == null)
                return;

            if (decker is BedarfsDeckerDispoStapel)
            {
                BedarfsDeckerDispoStapel = decker as BedarfsDeckerDispoStapel;
                return;
            }

            if (decker is BedarfsDeckerFaStapel)
            {
                BedarfsDeckerFaStapel = decker as BedarfsDeckerFaStapel;
                return;
            }

            if (decker is BedarfsDeckerEk)
            {
                BedarfsDeckerEk = decker as BedarfsDeckerEk;
                return;
            }

            if (decker is BedarfsDeckerFa)
            {
                BedarfsDeckerFa = decker as BedarfsDeckerFa;
                return;
            }

            throw new NotSupportedException("BedarfsDecker-Typ '" + decker.GetType().Name + "' nicht unterstützt.");
        }

        /// <summary>
        /// Returns a single decker even when several typed properties are set, choosing the first
        /// non-null in check order. With none set it throws rather than returning null.
        /// </summary>
        private IBedarfsDecker CombineBedarfsDecker()
        {
            if (BedarfsDeckerDispoStapel != null)
                return BedarfsDeckerDispoStapel;

            if (BedarfsDeckerFaStapel != null)
                return BedarfsDeckerFaStapel;

            if (BedarfsDeckerEk != null)
                return BedarfsDeckerEk;

            if (BedarfsDeckerFa != null)
                return BedarfsDeckerFa;

            throw new NotSupportedException("BedarfsDecker-Typ nicht unterstützt.");
        }
    }
}
