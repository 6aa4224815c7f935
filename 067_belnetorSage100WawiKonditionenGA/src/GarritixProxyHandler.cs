/*
 * Copies condition data between Sage 100 documents and their positions and the containers of the
 * Beleg proxy, and passes named proxy service calls on to BelegServiceCalls. The four context
 * handlers form two pairs. BelegToContainer and BelegPositionToContainer write conditions, scale
 * conditions, price origin and integer or decimal flags into the container. ContainerToBeleg and
 * ContainerToBelegPosition read the same container keys back into the Beleg or Position
 * properties. Each handler first checks that the context has the expected concrete type, and it
 * logs and rethrows any failure. The converters in the last region turn condition lists and price
 * origin objects into DataContainer and DataContainerSet entries and back, dropping repeated
 * CollectionKeys when reading.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.DataAccess;
using Renlarex.Core.Entities;
using Renlarex.Core.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.ServiceCalls;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;

namespace belnetor.Sage100.Wawi.Konditionen.GARRITIX
{
    /// <summary>
    /// GARRITIX Proxy Handler
    /// </summary>
    public static class GarritixProxyHandler
    {
        #region Eventhandler DataContainer

        /// <summary>
        /// MapObjectToDataContainer
        /// </summary>
        /// <param name="context">GarritixContext</param>
        /// <returns>success</returns>
        internal static bool BelegToContainer(IGarritixContext context)
        {
            // Returns true on success and never false. A context of the wrong type, or any error
            // during mapping, is logged and rethrown, so the caller always sees the exception.
            try
            {
                // safety cast to the right context type
                if (!(context is GarritixContextBelegProxyBelegToContainer typedContext)) throw new ArgumentException("GarritixContext ungültig.", nameof(context));
                
                // Stays null when the document has no conditions.
                // KonditionenToKonditionenDataContainer turns null into an empty set, so the
                // BelnetorKonditionen child is written in both cases.
                KonditionList konditionList = null;
                
                // HasKonditionen guards GetKonditionen, so documents without conditions are
                // handled without calling the getter.
                if (typedContext.Beleg.HasKonditionen())
                {
                    konditionList = typedContext.Beleg.GetKonditionen();
                }

                // When read back by ContainerToBeleg, an empty set here converts to null and
                // removes the stored condition parameter instead of setting an empty list.
                typedContext.DataContainer.SetChild("BelnetorKonditionen", KonditionenToKonditionenDataContainer(konditionList));

                string parameterStaffel = "belnetorStaffelKonditionenCalculate";
                // A missing parameter is first created with 0, so the indexer read on the next
                // line has a value. As a side effect, the document itself gains the default.
                if (!typedContext.Beleg.GarritixProperties.ExistParameter(parameterStaffel)) typedContext.Beleg.GarritixProperties.IntegerValues[parameterStaffel] = 0;
                // The property key and the container key differ. The property is
                // belnetorStaffelKonditionenCalculate and the container field is
                // BelnetorKonditionenStaffelKonditionenCalculate. ContainerToBeleg uses the same
                // pair in reverse.
                typedContext.DataContainer.Fill("BelnetorKonditionenStaffelKonditionenCalculate", typedContext.Beleg.GarritixProperties.IntegerValues[parameterStaffel]);
                
                string parameterFlag = "belnetorKonditionenFlag";
                // Same default-then-copy step for the flag. A document without
                // belnetorKonditionenFlag gets 0 both in its properties and in the container field
                // BelnetorKonditionenFlag.
                if (!typedContext.Beleg.GarritixProperties.ExistParameter(parameterFlag)) typedContext.Beleg.GarritixProperties.IntegerValues[parameterFlag] = 0;
                typedContext.DataContainer.Fill("BelnetorKonditionenFlag", typedContext.Beleg.GarritixProperties.IntegerValues[parameterFlag]);
                
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// MapPositionToDataContainerPosition
        /// </summary>
        /// <param name="context">GarritixContextBelegPositionProxyBelegPositionToContainerPosition</param>
        /// <returns>success</returns>
        internal static bool BelegPositionToContainer(IGarritixContext context)
        {
            // Mirrors BelegToContainer for one position. It also writes the scale condition list,
            // four more flags and the price origin. As there, the method returns true or throws
            // after logging.
            try
            {
                // safety cast to the right context type
                if (!(context is GarritixContextBelegPositionProxyBelegPositionToContainerPosition typedContext)) throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // Null when the position has no conditions, which makes the converter write an
                // empty BelnetorKonditionen set.
                KonditionList konditionList = null;
                if (typedContext.Position.HasKonditionen())
                {
                    konditionList = typedContext.Position.GetKonditionen();
                }

                // The position's conditions go into DataContainerPosition under the same child
                // name the document uses, so both reverse mappings look for BelnetorKonditionen.
                typedContext.DataContainerPosition.SetChild("BelnetorKonditionen", KonditionenToKonditionenDataContainer(konditionList));

                // belnetorStaffelKonditionen
                List<KonditionItem> staffelKonditions = null;
                string para11 = "belnetorStaffelKonditionen";
                // Scale conditions live in ObjectValues and are read with an as cast. A missing
                // parameter, or a stored value of another type, leaves the list null, and an empty
                // set is written.
                if (typedContext.Position.GARRITIXProperties.ExistParameter(para11))
                {
                    staffelKonditions = typedContext.Position.GARRITIXProperties.ObjectValues[para11] as List<KonditionItem>;
                }

                // StaffelkonditionenToStaffelkonditionenDataContainer writes a reduced field set.
                // ContainerToBelegPosition must read this child with the matching scale condition
                // reader, not the condition reader.
                typedContext.DataContainerPosition.SetChild("BelnetorStaffelKonditionen", StaffelkonditionenToStaffelkonditionenDataContainer(staffelKonditions));

                // belnetorStaffelKonditionenCalculate-> Position wurde neu initialisiert
                string para2 = "belnetorStaffelKonditionenCalculate";
                // Each of the following integer flags is defaulted to 0 on the position when
                // absent and then copied to a container field with the BelnetorKonditionen prefix.
                // ContainerToBelegPosition maps the same names back.
                if (!typedContext.Position.GARRITIXProperties.ExistParameter(para2)) typedContext.Position.GARRITIXProperties.IntegerValues[para2] = 0;
                typedContext.DataContainerPosition.Fill("BelnetorKonditionenStaffelKonditionenCalculate", typedContext.Position.GARRITIXProperties.IntegerValues[para2]);

                // belnetorKondVKIstRabattfaehig -> VK: Beleg oder Position rabattfähig
                string para3 = "belnetorKondVKIstRabattfaehig";
                if (!typedContext.Position.GARRITIXProperties.ExistParameter(para3)) typedContext.Position.GARRITIXProperties.IntegerValues[para3] = 0;
                typedContext.DataContainerPosition.Fill("BelnetorKonditionenVKIstRabattfaehig", typedContext.Position.GARRITIXProperties.IntegerValues[para3]);

                // belnetorStaffelKonditionenIgnoreRecalc
                string para4 = "belnetorStaffelKonditionenIgnoreRecalc";
                if (!typedContext.Position.GARRITIXProperties.ExistParameter(para4)) typedContext.Position.GARRITIXProperties.IntegerValues[para4] = 0;
                typedContext.DataContainerPosition.Fill("BelnetorKonditionenStaffelKonditionenIgnoreRecalc", typedContext.Position.GARRITIXProperties.IntegerValues[para4]);

                // belnetorRemoveVerdeckteKonditionen
                string para5 = "belnetorRemoveVerdeckteKonditionen";
                if (!typedContext.Position.GARRITIXProperties.ExistParameter(para5)) typedContext.Position.GARRITIXProperties.IntegerValues[para5] = 0;
                typedContext.DataContainerPosition.Fill("BelnetorKonditionenRemoveVerdeckteKonditionen", typedContext.Position.GARRITIXProperties.IntegerValues[para5]);

                // belnetorMengeBasisProPalette
                string para6 = "belnetorMengeBasisProPalette";
                // This value is a decimal kept in DecimalValues, so both its default and its
                // container field are decimal rather than int.
                if (!typedContext.Position.GARRITIXProperties.ExistParameter(para6)) typedContext.Position.GARRITIXProperties.DecimalValues[para6] = 0;
                typedContext.DataContainerPosition.Fill("BelnetorKonditionenMengeBasisProPalette", typedContext.Position.GARRITIXProperties.DecimalValues[para6]);

                // Preisherkunft
                PreisherkunftErfassung preisHerkunft = null;
                // Without a stored price origin the converter receives null and writes a default
                // PreisherkunftErfassung. This means every price origin header field and the
                // BelnetorPreisherkunft child are always present on the position container.
                if (typedContext.Position.HasPreisherkunft())
                {
                    preisHerkunft = typedContext.Position.GetPreisherkunft();
                }

                // Writes straight into DataContainerPosition instead of returning a child. The
                // price origin header fields sit on the position container itself, and only its
                // item list is a child set.
                PreisherkunftErfassungToPreisherkunftErfassungDataContainer(preisHerkunft, typedContext.DataContainerPosition);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// DataContainerToBeleg
        /// </summary>
        /// <param name="context">GarritixContextBelegProxyContainerToBeleg</param>
        /// <returns>success</returns>
        internal static bool ContainerToBeleg(IGarritixContext context)
        {
            // Reads back what BelegToContainer wrote. Each value is applied only when its key is
            // present, so a container lacking a key leaves the matching document property
            // unchanged. Returns true or rethrows after logging.
            try
            {
                // safety cast to the right context type
                if (!(context is GarritixContextBelegProxyContainerToBeleg typedContext)) throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // belnetorKonditionen
                KonditionList konditions = null;
                // The container field starts with an upper-case letter, while the document
                // parameter removed below starts with a lower-case one.
                string field = "BelnetorKonditionen";
                string para1 = "belnetorKonditionen";
                // A present but empty condition set converts to null and removes
                // belnetorKonditionen from the document. A non-empty set replaces the document's
                // conditions through SetKonditionen.
                if (typedContext.DataContainer.ContainsField(field))
                {
                    konditions = KonditionenDataContainerToKonditionen(typedContext.DataContainer.GetChild<DataContainerSet>(field));
                    if (konditions != null) typedContext.Beleg.SetKonditionen(konditions);
                    else if (typedContext.Beleg.GarritixProperties.ExistParameter(para1)) typedContext.Beleg.GarritixProperties.RemoveParameter(para1);
                }

                // belnetorStaffelKonditionenCalculate
                string field2 = "BelnetorKonditionenStaffelKonditionenCalculate";
                string para2 = "belnetorStaffelKonditionenCalculate";
                if (typedContext.DataContainer.ContainsField(field2))
                {
                    // Assigned through the IntegerValues indexer whether or not the parameter
                    // already exists on the document.
                    var staffelKonditionenListeAnwenden = typedContext.DataContainer.GetInt32(field2);
                    typedContext.Beleg.GarritixProperties.IntegerValues[para2] = staffelKonditionenListeAnwenden;
                }

                // belnetorKonditionenFlag
                string field3 = "BelnetorKonditionenFlag";
                string para3 = "belnetorKonditionenFlag";
                // Same pattern for the flag: copied only when the container field exists,
                // otherwise the document keeps its current value.
                if (typedContext.DataContainer.ContainsField(field3))
                {
                    var belnetorKonditionenFlag = typedContext.DataContainer.GetInt32(field3);
                    typedContext.Beleg.GarritixProperties.IntegerValues[para3] = belnetorKonditionenFlag;
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// DataContainerPositionToBelegPosition
        /// </summary>
        /// <param name="context">GarritixContextBelegPositionProxyContainerPositionToBelegPosition</param>
        /// <returns>success</returns>
        internal static bool ContainerToBelegPosition(IGarritixContext context)
        {
            // Inverse of BelegPositionToContainer, and every step runs only when its container key
            // is present. The conditions step tests ContainsChild, while all the other steps test
            // ContainsField.
            try
            {
                // safety cast to the right context type
                if (!(context is GarritixContextBelegPositionProxyContainerPositionToBelegPosition typedContext)) throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // belnetorKonditionen
                string field = "BelnetorKonditionen";
                string para1 = "belnetorKonditionen";
                KonditionList konditions = null;
                if (typedContext.DataContainerPosition.ContainsChild(field))
                {
                    // An empty set gives null and removes belnetorKonditionen from the position. A
                    // non-empty set replaces the position's conditions.
                    konditions = KonditionenDataContainerToKonditionen(typedContext.DataContainerPosition.GetChild<DataContainerSet>(field));
                    if (konditions != null) typedContext.Position.SetKonditionen(konditions);
                    else if (typedContext.Position.GARRITIXProperties.ExistParameter(para1)) typedContext.Position.GARRITIXProperties.RemoveParameter(para1);
                }

                // belnetorStaffelKonditionen
                string field2 = "BelnetorStaffelKonditionen";
                // The container child and the ObjectValues parameter use the same name apart from
                // the case of the first letter.
                string para2 = "belnetorStaffelKonditionen";
                List<KonditionItem> staffelKonditionCollection = null;
                if (typedContext.DataContainerPosition.ContainsField(field2))
                {
                    // The scale condition reader returns an empty list rather than null for an
                    // empty set. An empty container set therefore stores an empty list under
                    // belnetorStaffelKonditionen.
                    staffelKonditionCollection = StaffelkonditionenDataContainerToStaffelkonditionen(typedContext.DataContainerPosition.GetChild<DataContainerSet>(field2));
                    if (staffelKonditionCollection != null) typedContext.Position.GARRITIXProperties.ObjectValues[para2] = staffelKonditionCollection;
                    else if (typedContext.Position.GARRITIXProperties.ExistParameter(para2)) typedContext.Position.GARRITIXProperties.RemoveParameter(para2);
                }
                
                // belnetorStaffelKonditionenCalculate
                string field3 = "BelnetorKonditionenStaffelKonditionenCalculate";
                string para3 = "belnetorStaffelKonditionenCalculate";
                if (typedContext.DataContainerPosition.ContainsField(field3))
                {
                    // GetInt32 is used for all four integer flags, matching the ints written by
                    // BelegPositionToContainer.
                    typedContext.Position.GARRITIXProperties.IntegerValues[para3] = typedContext.DataContainerPosition.GetInt32(field3);
                }

                // belnetorKondVKIstRabattfaehig
                string field4 = "BelnetorKonditionenVKIstRabattfaehig";
                string para4 = "belnetorKondVKIstRabattfaehig";
                if (typedContext.DataContainerPosition.ContainsField(field4))
                {
                    typedContext.Position.GARRITIXProperties.IntegerValues[para4] = typedContext.DataContainerPosition.GetInt32(field4);
                }

                // belnetorStaffelKonditionenIgnoreRecalc
                string field5 = "BelnetorKonditionenStaffelKonditionenIgnoreRecalc";
                string para5 = "belnetorStaffelKonditionenIgnoreRecalc";
                if (typedContext.DataContainerPosition.ContainsField(field5))
                {
                    typedContext.Position.GARRITIXProperties.IntegerValues[para5] = typedContext.DataContainerPosition.GetInt32(field5);
                }

                // belnetorRemoveVerdeckteKonditionen
                string field6 = "BelnetorKonditionenRemoveVerdeckteKonditionen";
                string para6 = "belnetorRemoveVerdeckteKonditionen";
                // Copied as written. A value of 0, the default set when the position lacked the
                // flag, is stored back as 0 rather than removed.
                if (typedContext.DataContainerPosition.ContainsField(field6))
                {
                    typedContext.Position.GARRITIXProperties.IntegerValues[para6] = typedContext.DataContainerPosition.GetInt32(field6);
                }

                // belnetorMengeBasisProPalette
                string field7 = "BelnetorKonditionenMengeBasisProPalette";
                string para7 = "belnetorMengeBasisProPalette";
                if (typedContext.DataContainerPosition.ContainsField(field7))
                {
                    // The pallet base quantity is read as a decimal and stored in DecimalValues,
                    // keeping the type it was written with.
                    typedContext.Position.GARRITIXProperties.DecimalValues[para7] = ConversionHelper.ToDecimal(typedContext.DataContainerPosition.GetValue<decimal>(field7));
                }

                // Preisherkunft
                PreisherkunftErfassung pre = null;
                // The container key checked here is the item child set. The parameter removed on
                // failure has a different name, belnetorKonditionenPreisherkunft.
                string field99 = "BelnetorPreisherkunft";
                string para99 = "belnetorKonditionenPreisherkunft";
                // The presence of BelnetorPreisherkunft decides whether the price origin is
                // rebuilt. The converter then reads the header fields from the position container
                // itself and the items from this child.
                if (typedContext.DataContainerPosition.ContainsField(field99))
                {
                    // The converter always builds an object or throws. With the key present, the
                    // position's price origin is replaced through SetPreisherkunft even when every
                    // field holds its default.
                    pre = PreisherkunftErfassungDataContainerToPreisherkunftErfassung(typedContext.DataContainerPosition);
                    if (pre != null) typedContext.Position.SetPreisherkunft(pre);
                    else if (typedContext.Position.GARRITIXProperties.ExistParameter(para99)) typedContext.Position.GARRITIXProperties.RemoveParameter(para99);
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Eventhandler ServiceCalls
                        
        /// <summary>
        /// HandleBelegProxyServiceCall
        /// </summary>
        /// <param name="context">GarritixContext</param>
        internal static void HandleBelegProxyServiceCall(IGarritixContext context)
        {
            // Unlike the mapping handlers, the context is cast directly and outside the try. A
            // context of another type throws an InvalidCastException to the caller without being
            // logged or recorded as an error.
            var typedContext = (GarritixContextBelegProxyServiceCall)context;
            // Errors inside this block are not rethrown. They are logged and appended to the
            // context's error list with code 25020 and the exception message, so callers learn of
            // them only through that list.
            try
            {
                // Logging
                TraceLog.LogWarning("HandleBelegProxyServiceCall: " + typedContext.ServiceCall);

                // Each known service call name maps to one BelegServiceCalls method, which
                // receives the Mandant and the whole Beleg. A name that matches no case does
                // nothing beyond the warning logged above.
                switch (typedContext.ServiceCall)
                {
                    // Only logs a second warning, so it can be used to confirm that a service call
                    // reaches this handler without changing the document.
                    case "BelnetorKonditionenDummyRoundTrip":                   // Dummy (RoundTipTest + Logging)
                        {
                            TraceLog.LogWarning($@"ServiceCall: '{typedContext.ServiceCall}'");
                            break;
                        }
                    case "BelnetorKonditionenReInitKonditionen":                // Kondition aus Beleg neu holen
                        {
                            // Hands the whole document to the service call. Nothing here checks
                            // whether the document currently has conditions.
                            BelegServiceCalls.BelegReInitKonditionen(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }                    
                    case "BelnetorKonditionenPreisBelegdatum":                  // Preisbasis Belegdatum
                        {
                            // Both price base calls use the same method and differ only in the
                            // Constants.BasisPreisfindung value passed.
                            BelegServiceCalls.BelegReInitKonditionenPreisbasis(typedContext.Mandant, typedContext.Beleg, Constants.BasisPreisfindung.Belegdatum);
                            break;
                        }                    
                    case "BelnetorKonditionenPreisLiefertermin":                // Preisbasis Liefertermin
                        {
                            BelegServiceCalls.BelegReInitKonditionenPreisbasis(typedContext.Mandant, typedContext.Beleg, Constants.BasisPreisfindung.Liefertermin);
                            break;
                        }                    
                    // The three position change calls receive the Beleg, not a position object,
                    // just like the document-level calls.
                    case "BelnetorKonditionenPositionEinzelpreisChanged":       // Einzelpreis in Position manuell geändert
                        {
                            BelegServiceCalls.PositionEinzelpreisChanged(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }                    
                    case "BelnetorKonditionenPositionRabattChanged":            // Kondition in Position manuell geändert
                        {
                            BelegServiceCalls.PositionRabattChanged(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }                    
                    case "BelnetorKonditionenPositionMengeChanged":             // Menge in Position manuell geändert
                        {
                            BelegServiceCalls.PositionMengeChanged(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }
                    // Unlike the other case labels, these two names have no BelnetorKonditionen
                    // prefix, so callers must send them exactly as written.
                    case "PositionPreparePreisherkunft":            // Preisherkunft für Position erstellen
                        {
                            BelegServiceCalls.PositionPreparePreisherkunft(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }
                    case "BelegPreparePreisherkunft":               // Preisherkunft für Beleg erstellen
                        {
                            BelegServiceCalls.BelegPreparePreisherkunft(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }                    
                    case "BelnetorKonditionenBelegPreisherkunftUebernehmen":    // Preisänderungen in Beleg zu ändernde Belegpositionen
                        {
                            // Both take-over calls share SavePreisherkunftToBeleg and differ only
                            // in the boolean: false here, true in the position variant below.
                            BelegServiceCalls.SavePreisherkunftToBeleg(typedContext.Mandant, typedContext.Beleg, false);
                            break;
                        }
                    case "BelnetorKonditionenPositionPreisherkunftUebernehmen": // Preisänderungen in Beleg nur Belegposition
                        {
                            BelegServiceCalls.SavePreisherkunftToBeleg(typedContext.Mandant, typedContext.Beleg, true);
                            break;
                        }
                    case "BelnetorKonditionenPrepareVkBeleg":                   // ReInitKonditionMengenbasis für AB
                        {
                            // The case name and the called method differ: PrepareVkBeleg invokes
                            // BelegPreparePositionen.
                            BelegServiceCalls.BelegPreparePositionen(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }                    
                    case "BelnetorKonditionenReInitStaffelKonditionen":       // Aktuelle Staffelkonditionnen füe Ben. Position anwenden
                        {
                            // This case has no default branch after it, so any unlisted name falls
                            // out of the switch silently.
                            BelegServiceCalls.BelegReInitStaffelkonditionen(typedContext.Mandant, typedContext.Beleg);
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                typedContext.Errors.AppendError(25020, ex.Message);
            }
        }

        #endregion

        #region private functions
                
        // DataContainerSet -> Konditionen (Beleg und Position)
        /// <summary>
        /// KonditionenDataContainerToKonditionen
        /// </summary>
        internal static KonditionList KonditionenDataContainerToKonditionen(DataContainerSet dtoKonditionen)
        {
            // Returns null, not an empty list, when the set has no entries, and callers use that
            // null to remove stored conditions. Count is read without a null check, so the set
            // passed in must not be null.
            KonditionList konditions = null;
            if (dtoKonditionen.Count > 0)
            {
                konditions = new KonditionList();

                // Each container becomes a KonditionAbfItem. Every field is read by name and
                // converted, small integer fields are narrowed to Int16, and the enum fields are
                // cast from that Int16.
                foreach (DataContainer dc in dtoKonditionen)
                {
                    // The UUID comes from the container's UuidValue rather than from a named
                    // field, matching the writer, which stores it there.
                    var kond = new KonditionAbfItem
                    {
                        BelId = ConversionHelper.ToInt32(dc.GetValue<int>("BelID")),
                        BelPosID = ConversionHelper.ToInt32(dc.GetValue<int>("BelPosID")),
                        Tan = ConversionHelper.ToInt32(dc.GetValue<int>("Tan")),
                        Basis = ConversionHelper.ToDecimal(dc.GetValue<decimal>("Basis")),
                        BasisEW = ConversionHelper.ToDecimal(dc.GetValue<decimal>("BasisEW")),
                        Betrag = ConversionHelper.ToDecimal(dc.GetValue<decimal>("Betrag")),
                        BetragEW = ConversionHelper.ToDecimal(dc.GetValue<decimal>("BetragEW")),
                        DezimalstellenPreis = ConversionHelper.ToInt16(dc.GetValue<int>("DezimalstellenPreis")),
                        DezimalstellenSatz = ConversionHelper.ToInt16(dc.GetValue<int>("DezimalstellenSatz")),
                        BezeichnungListe = ConversionHelper.ToString(dc.GetValue<string>("BezeichnungListe")),
                        BezeichnungGruppe = ConversionHelper.ToString(dc.GetValue<string>("BezeichnungGruppe")),
                        KonditionID = ConversionHelper.ToInt32(dc.GetValue<int>("KonditionID")),
                        KonditionListeID = ConversionHelper.ToString(dc.GetValue<string>("KonditionListeID")),
                        KonditionTyp = (Constants.KonditionTyp)ConversionHelper.ToInt16(dc.GetValue<int>("KonditionTyp")),
                        Ebene = ConversionHelper.ToInt16(dc.GetValue<int>("Ebene")),
                        KonditionSatz = ConversionHelper.ToDecimal(dc.GetValue<decimal>("KonditionSatz")),
                        GueltigVon = ConversionHelper.ToDateTime(dc.GetValue<DateTime>("GueltigVon")),
                        GueltigBis = ConversionHelper.ToDateTime(dc.GetValue<DateTime>("GueltigBis")),
                        ErloesminderungsKonto = ConversionHelper.ToString(dc.GetValue<string>("ErloesminderungsKonto")),
                        RueckstellungKonto = ConversionHelper.ToString(dc.GetValue<string>("RueckstellungKonto")),
                        StaffelMenge = ConversionHelper.ToDecimal(dc.GetValue<decimal>("StaffelMenge")),
                        StaffelME = (Constants.StaffelMengeart)ConversionHelper.ToInt16(dc.GetValue<int>("StaffelME")),
                        Qualifier = ConversionHelper.ToString(dc.GetValue<string>("Qualifier")),
                        StaffelKonditionModus = (Constants.StaffelKonditionModus)ConversionHelper.ToInt16(dc.GetValue<int>("StaffelKonditionModus")),
                        Sonderpreis = ConversionHelper.ToDecimal(dc.GetValue<decimal>("Sonderpreis")), // Belnetor.Sage100.Wawi.Konditionen.Entities.KonditionItem wird an die Felder übergeben
                        UUID = dc.UuidValue,
                    };

                    // Duplicates by CollectionKey are dropped and the first occurrence wins. For
                    // example, two containers whose rebuilt items share a key give a list with one
                    // item carrying the first container's values.
                    if (!konditions.Any(p=> p.CollectionKey == kond.CollectionKey)) konditions.Add(kond);
                }
            }
            return konditions;
        }

        /// <summary>
        /// Returns an empty set for null input, so callers can pass a missing condition list
        /// straight through. For each item it writes the full field set, including the document and
        /// position ids, Tan, and the base and amount values that the scale condition writer omits.
        /// </summary>
        internal static DataContainerSet KonditionenToKonditionenDataContainer(KonditionList konditions)
        {
			try
			{
                // Belnetor.Sage100.Wawi.Konditionen.Entities.KonditionItem wird übergeben
                var dtoKonditionen = new DataContainerSet();
                if (konditions is null) return dtoKonditionen;

                foreach (var kond in konditions)
                {
                    var dc = new DataContainer();
                    dc.Fill("BelID", kond.BelId);
                    dc.Fill("BelPosID", kond.BelPosID);
                    dc.Fill("Tan", kond.Tan);
                    dc.Fill("Basis", kond.Basis);
                    dc.Fill("BasisEW", kond.BasisEW);
                    dc.Fill("Betrag", kond.Betrag);
                    dc.Fill("BetragEW", kond.BetragEW);
                    // Int16 fields are widened and enum fields converted to Int32, matching the
                    // reader, which fetches them with GetValue<int> before narrowing again.
                    dc.Fill("DezimalstellenPreis", ConversionHelper.ToInt32(kond.DezimalstellenPreis));
                    dc.Fill("DezimalstellenSatz", ConversionHelper.ToInt32(kond.DezimalstellenSatz));
                    dc.Fill("BezeichnungListe", kond.BezeichnungListe);
                    dc.Fill("BezeichnungGruppe", kond.BezeichnungGruppe);
                    dc.Fill("KonditionID", kond.KonditionID);
                    dc.Fill("KonditionListeID", kond.KonditionListeID);
                    dc.Fill("Ebene", ConversionHelper.ToInt32(kond.Ebene));
                    dc.Fill("KonditionSatz", kond.KonditionSatz);
                    dc.Fill("GueltigVon", kond.GueltigVon);
                    dc.Fill("GueltigBis", kond.GueltigBis);
                    dc.Fill("ErloesminderungsKonto", kond.ErloesminderungsKonto);
                    dc.Fill("RueckstellungKonto", kond.RueckstellungKonto);
                    dc.Fill("KonditionTyp", ConversionHelper.ToInt32(kond.KonditionTyp));
                    dc.Fill("StaffelMenge", kond.StaffelMenge);
                    dc.Fill("StaffelME", ConversionHelper.ToInt32(kond.StaffelME));
                    dc.Fill("Qualifier", kond.Qualifier);
                    dc.Fill("StaffelKonditionModus", ConversionHelper.ToInt32(kond.StaffelKonditionModus));
                    // Writes a warning-level trace entry with the numeric mode once for each
                    // condition converted.
                    TraceLog.LogWarning("KonditionenToKonditionenDataContainer: StaffelKonditionModus: " + ConversionHelper.ToInt32(kond.StaffelKonditionModus));
                    dc.Fill("Sonderpreis", kond.Sonderpreis);

					// The container key is the Base64 encoding of the item's CollectionKey. The
					// reader never reads KeyValue back and relies on the CollectionKey of the
					// rebuilt item instead.
					dc.KeyValue = kond.CollectionKey.Base64Encode();

					// Items without a UUID get a new GUID written back onto the source item. The
					// item keeps that identity on later mappings, and the reader restores it from
					// UuidValue.
					if (string.IsNullOrEmpty(kond.UUID)) kond.UUID = Guid.NewGuid().ToString();

					dc.UuidValue = kond.UUID;

					// Adds the container unless DataContainerSet.Contains already reports it as
					// present.
					if (!dtoKonditionen.Contains(dc)) dtoKonditionen.Add(dc);
				}

                return dtoKonditionen;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
        }

        // DataContainerSet -> Staffelkonditionen
        /// <summary>
        /// StaffelkonditionenDataContainerToStaffelkonditionen
        /// </summary>
        internal static List<KonditionItem> StaffelkonditionenDataContainerToStaffelkonditionen(DataContainerSet dtoKonditionen)
        {
            // Starts from an empty list, so unlike the condition reader it never returns null, and
            // an empty set gives an empty list. Count is read directly, so the set must not be
            // null.
            List<KonditionItem> konditions = new List<KonditionItem>();
            if (dtoKonditionen.Count > 0)
            {
                foreach (DataContainer dc in dtoKonditionen)
                {
                    // Builds a plain KonditionItem without the document, position, Tan, base and
                    // amount fields, matching the reduced field set the scale condition writer
                    // emits.
                    var kond = new KonditionItem
                    {
                        DezimalstellenPreis = ConversionHelper.ToInt16(dc.GetValue<int>("DezimalstellenPreis")),
                        DezimalstellenSatz = ConversionHelper.ToInt16(dc.GetValue<int>("DezimalstellenSatz")),
                        BezeichnungListe = ConversionHelper.ToString(dc.GetValue<string>("BezeichnungListe")),
                        BezeichnungGruppe = ConversionHelper.ToString(dc.GetValue<string>("BezeichnungGruppe")),
                        KonditionID = ConversionHelper.ToInt32(dc.GetValue<int>("KonditionID")),
                        KonditionListeID = ConversionHelper.ToString(dc.GetValue<string>("KonditionListeID")),
                        KonditionTyp = (Constants.KonditionTyp)ConversionHelper.ToInt16(dc.GetValue<int>("KonditionTyp")),
                        Ebene = ConversionHelper.ToInt16(dc.GetValue<int>("Ebene")),
                        KonditionSatz = ConversionHelper.ToDecimal(dc.GetValue<decimal>("KonditionSatz")),
                        GueltigVon = ConversionHelper.ToDateTime(dc.GetValue<DateTime>("GueltigVon")),
                        GueltigBis = ConversionHelper.ToDateTime(dc.GetValue<DateTime>("GueltigBis")),
                        ErloesminderungsKonto = ConversionHelper.ToString(dc.GetValue<string>("ErloesminderungsKonto")),
                        RueckstellungKonto = ConversionHelper.ToString(dc.GetValue<string>("RueckstellungKonto")),
                        StaffelMenge = ConversionHelper.ToDecimal(dc.GetValue<decimal>("StaffelMenge")),
                        StaffelME = (Constants.StaffelMengeart)ConversionHelper.ToInt16(dc.GetValue<int>("StaffelME")),
                        Qualifier = ConversionHelper.ToString(dc.GetValue<string>("Qualifier")),
                        StaffelKonditionModus = (Constants.StaffelKonditionModus)ConversionHelper.ToInt16(dc.GetValue<int>("StaffelKonditionModus")),
                        Sonderpreis = ConversionHelper.ToDecimal(dc.GetValue<decimal>("Sonderpreis")), // Belnetor.Sage100.Wawi.Konditionen.Entities.KonditionItem wird übergeben                        
                        UUID = dc.UuidValue
                    };

                    // Logs each item's numeric mode as a warning, once per container read.
                    TraceLog.LogWarning($@"StaffelkonditionenDataContainerToStaffelkonditionen: StaffelKonditionModus: {ConversionHelper.ToInt32(kond.StaffelKonditionModus)}");

                    // List.Exists gives the same first-wins deduplication by CollectionKey as the
                    // condition reader.
                    if (!konditions.Exists(p => p.CollectionKey == kond.CollectionKey)) konditions.Add(kond);
                }
            }
            return konditions;
        }
        
        /// <summary>
        /// 
        /// StaffelkonditionenToStaffelkonditionenDataContainer 
        /// 
        /// </summary>
        internal static DataContainerSet StaffelkonditionenToStaffelkonditionenDataContainer(List<KonditionItem> konditions)
        {
			// Same shape as KonditionenToKonditionenDataContainer, but without the BelID,
			// BelPosID, Tan, Basis, BasisEW, Betrag and BetragEW fields. Null input again gives an
			// empty set.
			try
			{
                // Belnetor.Sage100.Wawi.Konditionen.Entities.KonditionItem wird übergeben
                DataContainerSet dtoKonditionen = new DataContainerSet();
                if (konditions is null) return dtoKonditionen;

                foreach (var kond in konditions)
                {
                    var dc = new DataContainer();
                    dc.Fill("DezimalstellenPreis", ConversionHelper.ToInt32(kond.DezimalstellenPreis));
                    dc.Fill("DezimalstellenSatz", ConversionHelper.ToInt32(kond.DezimalstellenSatz));
                    dc.Fill("BezeichnungListe", kond.BezeichnungListe);
                    dc.Fill("BezeichnungGruppe", kond.BezeichnungGruppe);
                    dc.Fill("KonditionID", kond.KonditionID);
                    dc.Fill("KonditionListeID", kond.KonditionListeID);
                    dc.Fill("Ebene", ConversionHelper.ToInt32(kond.Ebene));
                    dc.Fill("KonditionSatz", kond.KonditionSatz);
                    dc.Fill("GueltigVon", kond.GueltigVon);
                    dc.Fill("GueltigBis", kond.GueltigBis);
                    dc.Fill("ErloesminderungsKonto", kond.ErloesminderungsKonto);
                    dc.Fill("RueckstellungKonto", kond.RueckstellungKonto);
                    dc.Fill("KonditionTyp", ConversionHelper.ToInt32(kond.KonditionTyp));
                    dc.Fill("StaffelMenge", kond.StaffelMenge);
                    dc.Fill("StaffelME", ConversionHelper.ToInt32(kond.StaffelME));
                    dc.Fill("Qualifier", kond.Qualifier);
                    dc.Fill("StaffelKonditionModus", ConversionHelper.ToInt32(kond.StaffelKonditionModus));
                    dc.Fill("Sonderpreis", kond.Sonderpreis);

					// Key and UUID handling repeat the condition writer: the Base64 of
					// CollectionKey becomes KeyValue, and the source item gets a GUID when it has
					// none.
					dc.KeyValue = kond.CollectionKey.Base64Encode();

					if (string.IsNullOrEmpty(kond.UUID)) kond.UUID = Guid.NewGuid().ToString();

					dc.UuidValue = kond.UUID;


					// Adds the container unless DataContainerSet.Contains already reports it as
					// present.
					if (!dtoKonditionen.Contains(dc)) dtoKonditionen.Add(dc);
				}

                return dtoKonditionen;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
        }

        // DataContainer -> Preisherkunft
        /// <summary>
        /// PreisherkunftErfassungDataContainerToPreisherkunftErfassung
        /// </summary>
        internal static PreisherkunftErfassung PreisherkunftErfassungDataContainerToPreisherkunftErfassung(DataContainer dataContainer)
        {
			// The header fields come from the passed container itself and the items from its
			// BelnetorPreisherkunft child, matching where the writer puts them.
			try
			{
                PreisherkunftErfassung preisherkunft = null;

                string field0 = "BelnetorPreisherkunft";
                // The object is always created here, so this method returns a value or throws,
                // never null. MitPosInfo and NurLesen are read as int and converted to bool.
                preisherkunft = new PreisherkunftErfassung
                {
                    Beleg = ConversionHelper.ToString(dataContainer.GetValue<string>("BelnetorPreisherkunftBeleg")),
                    Betrag = ConversionHelper.ToDecimal(dataContainer.GetValue<decimal>("BelnetorPreisherkunftBetrag")),
                    Wkz = ConversionHelper.ToString(dataContainer.GetValue<string>("BelnetorPreisherkunftWkz")),
                    Menge = ConversionHelper.ToDecimal(dataContainer.GetValue<decimal>("BelnetorPreisherkunftMenge")),
                    MengeNks = ConversionHelper.ToInt16(dataContainer.GetValue<int>("BelnetorPreisherkunftMengeNks")),
                    Position = ConversionHelper.ToString(dataContainer.GetValue<string>("BelnetorPreisherkunftPosition")),
                    MitPosInfo = ConversionHelper.ToBoolean(dataContainer.GetValue<int>("BelnetorPreisherkunftMitPosInfo")),
                    HinweisText = ConversionHelper.ToString(dataContainer.GetValue<string>("BelnetorPreisherkunftHinweisText")),
                    NurLesen = ConversionHelper.ToBoolean(dataContainer.GetValue<int>("BelnetorPreisherkunftNurLesen")),
                    PreisherkunftCollection = new PreisherkunftList()
                };

                // The child set is iterated directly, so the container must carry
                // BelnetorPreisherkunft. ContainerToBelegPosition checks for that key before
                // calling.
                DataContainerSet dtoPreisherkunftList = dataContainer.GetChild<DataContainerSet>(field0);

                foreach (DataContainer dtoPreisherkunft in dtoPreisherkunftList)
                {
                    var tmpPreisherkunftItem = PreisherkunftItemDataContainerToPreisherkunftItem(dtoPreisherkunft);

                    // Items are deduplicated by the CollectionKey read from their Key field,
                    // keeping the first. An item list written with two equal keys comes back with
                    // one item.
                    if (!preisherkunft.PreisherkunftCollection.Any(p => p.CollectionKey == tmpPreisherkunftItem.CollectionKey)) preisherkunft.PreisherkunftCollection.Add(tmpPreisherkunftItem);                    
                }

                return preisherkunft;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
        }

        /// <summary>
        /// Writes the price origin header fields onto the given container and its items as a child
        /// set, all through ConversionHelper.
        /// </summary>
        internal static void PreisherkunftErfassungToPreisherkunftErfassungDataContainer(PreisherkunftErfassung preisherkunft, DataContainer dataContainer)
        {
			try
			{
                // A null price origin is replaced by a fresh default object. All header fields and
                // an item child set are then written in every case, and the reader finds them.
                if(preisherkunft == null) preisherkunft = new PreisherkunftErfassung();

                dataContainer.Fill("BelnetorPreisherkunftBeleg", ConversionHelper.ToString(preisherkunft.Beleg));
                dataContainer.Fill("BelnetorPreisherkunftBetrag", ConversionHelper.ToDecimal(preisherkunft.Betrag));
                dataContainer.Fill("BelnetorPreisherkunftWkz", ConversionHelper.ToString(preisherkunft.Wkz));
                dataContainer.Fill("BelnetorPreisherkunftMenge", ConversionHelper.ToDecimal(preisherkunft.Menge));
                dataContainer.Fill("BelnetorPreisherkunftMengeNks", ConversionHelper.ToInt32(preisherkunft.MengeNks));
                dataContainer.Fill("BelnetorPreisherkunftPosition", ConversionHelper.ToString(preisherkunft.Position));
                // MitPosInfo and NurLesen are written through ConversionHelper.ToBoolean, while
                // the reader fetches both with GetValue<int> before converting them back to bool.
                dataContainer.Fill("BelnetorPreisherkunftMitPosInfo", ConversionHelper.ToBoolean(preisherkunft.MitPosInfo));
                dataContainer.Fill("BelnetorPreisherkunftHinweisText", ConversionHelper.ToString(preisherkunft.HinweisText));
                dataContainer.Fill("BelnetorPreisherkunftNurLesen", ConversionHelper.ToBoolean(preisherkunft.NurLesen));

                DataContainerSet dtoPreisherkunftList = new DataContainerSet();

                // Unlike the readers, this writer adds every item without checking for repeated
                // keys. The items are deduplicated when they are read back.
                preisherkunft.PreisherkunftCollection.ForEach(p => dtoPreisherkunftList.Add(PreisherkunftItemToPreisherkunftItemDataContainer(p)));

                // Setting this child is what ContainerToBelegPosition tests to decide whether to
                // rebuild the price origin.
                dataContainer.SetChild("BelnetorPreisherkunft", dtoPreisherkunftList);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
        }
        
        /// <summary>
        /// Maps one container to a PreisherkunftItem. The keys Key, ME and PosType feed
        /// CollectionKey, Mengeneinheit and GridPosType, and the three enum fields are cast from
        /// Int16. There is no try here, so errors go to the caller, which logs them.
        /// </summary>
        internal static PreisherkunftItem PreisherkunftItemDataContainerToPreisherkunftItem(DataContainer dtoPreisherkunft)
        {
            var preisherkunftItem = new PreisherkunftItem
            {
                CollectionKey = ConversionHelper.ToString(dtoPreisherkunft.GetValue<string>("Key")),
                Abzug = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("Abzug")),
                Betrag = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("Betrag")),
                BetragManuell = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("BetragManuell")),
                Bezeichnung = ConversionHelper.ToString(dtoPreisherkunft.GetValue<string>("Bezeichnung")),
                Ebene = ConversionHelper.ToInt16(dtoPreisherkunft.GetValue<int>("Ebene")),
                Gesamt = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("Gesamt")),
                Mengeneinheit = ConversionHelper.ToString(dtoPreisherkunft.GetValue<string>("ME")),
                TemplateTyp = (PreisherkunftTemplateTypes)ConversionHelper.ToInt16(dtoPreisherkunft.GetValue<int>("TemplateTyp")),
                GridPosType = (PreisherkunftPosTypes)ConversionHelper.ToInt16(dtoPreisherkunft.GetValue<int>("PosType")),
                Preisherkunft = (PreisherkunftTyp)ConversionHelper.ToInt16(dtoPreisherkunft.GetValue<int>("Preisherkunft")),
                Prozentsatz = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("Prozentsatz")),
                ProzentsatzManuell = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("ProzentsatzManuell")),
                BelegPositionUuid = ConversionHelper.ToString(dtoPreisherkunft.GetValue<string>("BelegPositionUuid")),
                BelegRabattIndex = ConversionHelper.ToInt16(dtoPreisherkunft.GetValue<int>("BelegRabattIndex")),
                BelegStaffelrabattId = ConversionHelper.ToInt32(dtoPreisherkunft.GetValue<int>("BelegStaffelrabattId")),
                KonditionId = ConversionHelper.ToInt32(dtoPreisherkunft.GetValue<int>("KonditionId")),
                StaffelMenge = ConversionHelper.ToDecimal(dtoPreisherkunft.GetValue<decimal>("StaffelMenge")),
            };

            return preisherkunftItem;
        }
        
        /// <summary>
        /// Inverse of the item reader and uses the same keys. BelegStaffelrabattId and KonditionId
        /// are written as decimals, and the reader gets them back with GetValue&lt;int&gt; and
        /// ToInt32.
        /// </summary>
        internal static DataContainer PreisherkunftItemToPreisherkunftItemDataContainer(PreisherkunftItem preisherkunftItem)
        {
			try
			{
                DataContainer dtoPreisherkunftItem = new DataContainer();

                // The item's CollectionKey is stored under Key. This is the value the price origin
                // reader deduplicates on.
                dtoPreisherkunftItem.Fill("Key", ConversionHelper.ToString(preisherkunftItem.CollectionKey));
                dtoPreisherkunftItem.Fill("Abzug", ConversionHelper.ToDecimal(preisherkunftItem.Abzug));
                dtoPreisherkunftItem.Fill("Betrag", ConversionHelper.ToDecimal(preisherkunftItem.Betrag));
                dtoPreisherkunftItem.Fill("BetragManuell", ConversionHelper.ToDecimal(preisherkunftItem.BetragManuell));
                dtoPreisherkunftItem.Fill("Bezeichnung", ConversionHelper.ToString(preisherkunftItem.Bezeichnung));
                dtoPreisherkunftItem.Fill("Ebene", ConversionHelper.ToInt32(preisherkunftItem.Ebene));
                dtoPreisherkunftItem.Fill("Gesamt", ConversionHelper.ToDecimal(preisherkunftItem.Gesamt));
                dtoPreisherkunftItem.Fill("ME", ConversionHelper.ToString(preisherkunftItem.Mengeneinheit));
                dtoPreisherkunftItem.Fill("TemplateTyp", ConversionHelper.ToInt32(preisherkunftItem.TemplateTyp));
                dtoPreisherkunftItem.Fill("PosType", ConversionHelper.ToInt32(preisherkunftItem.GridPosType));
                dtoPreisherkunftItem.Fill("Preisherkunft", ConversionHelper.ToInt32(preisherkunftItem.Preisherkunft));
                dtoPreisherkunftItem.Fill("Prozentsatz", ConversionHelper.ToDecimal(preisherkunftItem.Prozentsatz));
                dtoPreisherkunftItem.Fill("ProzentsatzManuell", ConversionHelper.ToDecimal(preisherkunftItem.ProzentsatzManuell));
                dtoPreisherkunftItem.Fill("BelegPositionUuid", ConversionHelper.ToString(preisherkunftItem.BelegPositionUuid));
                dtoPreisherkunftItem.Fill("BelegRabattIndex", ConversionHelper.ToInt32(preisherkunftItem.BelegRabattIndex));
                dtoPreisherkunftItem.Fill("BelegStaffelrabattId", ConversionHelper.ToDecimal(preisherkunftItem.BelegStaffelrabattId));
                dtoPreisherkunftItem.Fill("KonditionId", ConversionHelper.ToDecimal(preisherkunftItem.KonditionId));
                dtoPreisherkunftItem.Fill("StaffelMenge", ConversionHelper.ToDecimal(preisherkunftItem.StaffelMenge));

                return dtoPreisherkunftItem;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
        }
        #endregion
    }
}
