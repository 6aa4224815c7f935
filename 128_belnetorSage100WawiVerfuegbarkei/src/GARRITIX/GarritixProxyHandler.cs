/*
 * Copies the availability add-on's state between sales-document engine objects and the screen's
 * data containers, and hooks into the document life cycle. The four ToContainer and ContainerTo
 * handlers form pairs: each value read from a document's or position's GARRITIX properties into a
 * container field is written back under the same key. Nested sets carry the stored stock rows and
 * demand-cover request, built and parsed by the four converters at the end. Service-call names are
 * dispatched to BelegServiceCalls, and the transform, add-position, before-save and after-save
 * hooks run checks, set flags or cancel the operation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Services;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.GARRITIX
{
    /// <summary>
    /// Static GARRITIX handlers for sales documents (Beleg) and their positions. They copy the
    /// availability add-on's values between the engine objects and the screen's data containers,
    /// route service calls, and run the checks after transform, before save and after save.
    /// </summary>
    public static class GarritixProxyHandler
    {
        #region Beleg ... ToContainer / ContainerTo...

        /// <summary>
        /// Fills the document container with the two menu and warning values from BelegHelper and,
        /// if present, the stored after-transform check value; ContainerToBeleg reads the same
        /// three fields back. Returns true on success and never false; any failure is logged and
        /// rethrown to the caller.
        /// </summary>
        internal static bool BelegToContainer(IGarritixContext context)
        {
            try
            {
                // The as-cast yields null for any other context type, so a handler registered for
                // the wrong event fails with ArgumentException, which the catch below logs and
                // rethrows.
                var dc = context as GarritixContextBelegProxyBelegToContainer;
                if (dc == null)
                    throw new ArgumentException(@"GarritixContext ungültig.", nameof(context));

                dc.DataContainer.Fill("BelnetorVerfuegbarkeitMenuValidateLieferterminFlag", Helpers.BelegHelper.GetBelegMenuValidateLieferterminFlag(dc.Beleg));
                dc.DataContainer.Fill("BelnetorVerfuegbarkeitWarningAfterSave", Helpers.BelegHelper.GetBelegWarningAfterSave(dc.Beleg));

                // Copied only when the property exists, so the container field stays absent.
                // ContainerToBeleg writes it back only when the field exists, so an unset property
                // stays unset across a round trip.
                if (dc.Beleg.GarritixProperties.ExistParameter("BelnetorVerfuegbarkeitCheckAfterTransform"))
                    dc.DataContainer.Fill("BelnetorVerfuegbarkeitCheckAfterTransform",
                        dc.Beleg.GarritixProperties.ShortValues["BelnetorVerfuegbarkeitCheckAfterTransform"]);

                return true;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Mirrors the position's GARRITIX properties into the position container field by field,
        /// each guarded by ExistParameter so that missing properties leave the field absent. The
        /// two menu and dialog flags and the two child sets are always written. Types change on the
        /// way: short flags become bool, shorts become int, and date strings become DateTime.
        /// </summary>
        internal static bool BelegPositionToContainer(IGarritixContext context)
        {
            try
            {
                var dc = context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition;
                if (dc == null)
                    throw new ArgumentException(@"GarritixContext ungültig.", nameof(context));

                // These two values always come from BelegHelper, even when nothing was stored,
                // unlike the guarded fields below.
                dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag", Helpers.BelegHelper.GetBelegPositionMenuFixterminGeaendertFlag(dc.Position));
                dc.DataContainerPosition.Fill("BelnetorDialogVerfuegbarkeitValidate", Helpers.BelegHelper.GetBelegPositionDialogVerfuegbarkeitValidate(dc.Position));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitArtikelnummer"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitArtikelnummer", ConversionHelper.ToString(dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitArtikelnummer"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitAuspraegungID"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitAuspraegungID", ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitAuspraegungID"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitMatchcode"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitMatchcode", ConversionHelper.ToString(dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitMatchcode"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitMenge"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitMenge", ConversionHelper.ToDecimal(dc.Position.GARRITIXProperties.DecimalValues["BelnetorVerfuegbarkeitMenge"]));

                // Dates are kept as strings in the position's GARRITIX properties and parsed here.
                // ContainerToBelegPosition writes them back with ToString("g"), so the two formats
                // must stay compatible.
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitLiefertermin"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitLiefertermin", ConversionHelper.ToDateTime(dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLiefertermin"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitLieferterminSelected"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitLieferterminSelected", ConversionHelper.ToDateTime(dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLieferterminSelected"]));

                // Boolean flags are stored as short with -1 meaning true. Any other stored value,
                // whether 0 or 1, shows as false here; the writer stores -1 or 0.
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstLieferterminGeaendert"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitIstLieferterminGeaendert", (dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstLieferterminGeaendert"] == -1));

                // Short values are widened to int for the container. ContainerToBelegPosition
                // casts them back to short, so an int outside the short range entered on the
                // screen would wrap rather than fail.
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitNachlieferungKunde"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitNachlieferungKunde", ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitNachlieferungKunde"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitNachlieferungArtikel"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitNachlieferungArtikel", ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitNachlieferungArtikel"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitIstManuell", (dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitPositionDelete"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitPositionDelete", (dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitPositionDelete"] == -1));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitDialogCancel"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitDialogCancel", (dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitDialogCancel"] == -1));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitDialogCancelValue"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitDialogCancelValue", ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitDialogCancelValue"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitSetStandardLiefertermin"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitSetStandardLiefertermin", (dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitSetStandardLiefertermin"] == -1));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitInfotextHeader"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitInfotextHeader", ConversionHelper.ToString(dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextHeader"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitInfotextAnnahmeschluss"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitInfotextAnnahmeschluss", ConversionHelper.ToString(dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextAnnahmeschluss"]));

                // Always set, even when the position has no stored stock rows; in that case the
                // child is an empty set, which keeps the child present for the reverse mapping.
                dc.DataContainerPosition.SetChild("BelnetorVerfuegbarkeitBelegPosInfo",
                    VerfuegbarkeitToVerfuegbarkeitDataContainer(dc.Mandant, dc.Position));

                // Read through IntegerValues here and written through IntegerValues in
                // ContainerToBelegPosition, so the mode keeps its full int range in both
                // directions.
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBedarfsdeckerModus"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitBedarfsdeckerModus",
                        ConversionHelper.ToInt32(
                            dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerModus"]));

                // The property name begins with a lowercase "belnetor" while the container field
                // begins with "Belnetor". ContainerToBelegPosition writes to the same lowercase
                // property, so the pair stays consistent only while both spellings are kept as
                // they are.
                if(dc.Position.GARRITIXProperties.ExistParameter("belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce",
                        ConversionHelper.ToDecimal(
                            dc.Position.GARRITIXProperties.DecimalValues["belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"]));

                if(dc.Position.GARRITIXProperties.ExistParameter("belnetorVerfuegbarkeitBedarfsdeckerLiefertermin"))
                    dc.DataContainerPosition.Fill("BelnetorVerfuegbarkeitBedarfsdeckerLiefertermin",
                    ConversionHelper.ToDateTime(
                        dc.Position.GARRITIXProperties.StringValues["belnetorVerfuegbarkeitBedarfsdeckerLiefertermin"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitArtikelBestellArtikel"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitArtikelBestellArtikel",
                        ConversionHelper.ToInt32(
                            dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitArtikelFertigungArtikel"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitArtikelFertigungArtikel",
                        ConversionHelper.ToInt32(
                            dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorMengeVerfuegbarHeute"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorMengeVerfuegbarHeute",
                        ConversionHelper.ToDecimal(
                            dc.Position.GARRITIXProperties.DecimalValues["BelnetorMengeVerfuegbarHeute"]));

                // Always set. It is an empty set when no demand-cover request is stored, and a set
                // with one container otherwise.
                dc.DataContainerPosition.SetChild("BelnetorVerfuegbarkeitBedarfsDeckerRequest",
                    BedarfsDeckerRequestToBedarfsDeckerRequestDataContainer(dc.Mandant, dc.Position));
                    
                if(dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitCheckAfterTransform"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitCheckAfterTransform",
                        ConversionHelper.ToInt32(
                            dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitCheckAfterTransform"]));

                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten",
                        ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten"]));
                
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse",
                        ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse"]));
                
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen",
                        ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen"]));
                
                if (dc.Position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel"))
                    dc.DataContainerPosition.Fill(
                        "BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel",
                        ConversionHelper.ToInt32(dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel"]));
               
                // Reaching here means every copy succeeded; errors are never reported through the
                // return value.
                return true;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the document container back into the document. The menu flag and the warning text
        /// are always written, using false and an empty string when the field is missing, so a
        /// container without them clears the document's values. The check value is copied only if
        /// its field exists.
        /// </summary>
        internal static bool ContainerToBeleg(IGarritixContext context)
        {
            try
            {
                var dc = context as GarritixContextBelegProxyContainerToBeleg;
                if (dc == null)
                    throw new ArgumentException(@"GarritixContext ungültig.", nameof(context));

                bool belegMenuValidateLieferterminFlag = false;
                if (dc.DataContainer.ContainsField("BelnetorVerfuegbarkeitMenuValidateLieferterminFlag"))
                    belegMenuValidateLieferterminFlag = dc.DataContainer.GetValue<bool>("BelnetorVerfuegbarkeitMenuValidateLieferterminFlag");
                Helpers.BelegHelper.SetBelegMenuValidateLieferterminFlag(dc.Beleg, belegMenuValidateLieferterminFlag);

                var belegWarningAfterSave = "";
                if (dc.DataContainer.ContainsField("BelnetorVerfuegbarkeitWarningAfterSave"))
                    belegWarningAfterSave = dc.DataContainer.GetValue<string>("BelnetorVerfuegbarkeitWarningAfterSave");

                // The container holds an int, which is narrowed to short for storage. A value of
                // 65536, for example, would be stored as 0.
                if (dc.DataContainer.ContainsField("BelnetorVerfuegbarkeitCheckAfterTransform"))
                    dc.Beleg.GarritixProperties.ShortValues["BelnetorVerfuegbarkeitCheckAfterTransform"] =
                        (short) dc.DataContainer.GetValue<int>("BelnetorVerfuegbarkeitCheckAfterTransform");

                // Written even when the field was missing, so the warning is reset to an empty
                // string in that case.
                Helpers.BelegHelper.SetBelegWarningAfterSave(dc.Beleg, belegWarningAfterSave);
                return true;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Writes the position's screen values back into its GARRITIX properties. Each field has to
        /// mirror a field written in BelegPositionToContainer.
        /// </summary>
        internal static bool ContainerToBelegPosition(IGarritixContext context)
        {
            try
            {
                var dc = context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition;
                if (dc == null)
                    throw new ArgumentException(@"GarritixContext ungültig.", nameof(context));

                // Defaults to false, so a container lacking the field resets the position's flag
                // instead of keeping the old one.
                bool belegPositionMenuFixterminGeaendertFlag = false;
                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag"))
                    belegPositionMenuFixterminGeaendertFlag = dc.DataContainerPosition.GetValue<bool>("BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag");
                Helpers.BelegHelper.SetBelegPositionMenuFixterminGeaendertFlag(dc.Position, belegPositionMenuFixterminGeaendertFlag);

                // The same local is reused for the dialog-validate flag. Resetting it to false
                // keeps the previous flag's value from leaking through when this field is missing.
                belegPositionMenuFixterminGeaendertFlag = false;
                if (dc.DataContainerPosition.ContainsField("BelnetorDialogVerfuegbarkeitValidate"))
                    belegPositionMenuFixterminGeaendertFlag = dc.DataContainerPosition.GetValue<bool>("BelnetorDialogVerfuegbarkeitValidate");
                Helpers.BelegHelper.SetBelegPositionDialogVerfuegbarkeitValidateFlag(dc.Position, belegPositionMenuFixterminGeaendertFlag);

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitArtikelnummer"))
                    dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitArtikelnummer"] = dc.DataContainerPosition.GetValue<string>("BelnetorVerfuegbarkeitArtikelnummer");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitAuspraegungID"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitAuspraegungID"] = dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitAuspraegungID");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitMatchcode"))
                    dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitMatchcode"] = dc.DataContainerPosition.GetValue<string>("BelnetorVerfuegbarkeitMatchcode");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitMenge"))
                    dc.Position.GARRITIXProperties.DecimalValues["BelnetorVerfuegbarkeitMenge"] = dc.DataContainerPosition.GetValue<decimal>("BelnetorVerfuegbarkeitMenge");

                // The "g" format uses the current culture's short date and short time and drops
                // seconds. A time of 14:30:45 is stored as 14:30, so the value read back later is
                // not identical. Any change of format here has to stay parseable by
                // ConversionHelper.ToDateTime in the reader.
                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitLiefertermin"))
                    dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLiefertermin"] = ConversionHelper.ToString(dc.DataContainerPosition.GetValue<DateTime>("BelnetorVerfuegbarkeitLiefertermin").ToString("g"), false);

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitLieferterminSelected"))
                    dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitLieferterminSelected"] = ConversionHelper.ToString(dc.DataContainerPosition.GetValue<DateTime>("BelnetorVerfuegbarkeitLieferterminSelected").ToString("g"), false);

                // true is stored as -1 and false as 0, which matches the == -1 test used when
                // reading.
                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitIstLieferterminGeaendert"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstLieferterminGeaendert"] = dc.DataContainerPosition.GetValue<bool>("BelnetorVerfuegbarkeitIstLieferterminGeaendert") ? (short) -1 : (short) 0;

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitNachlieferungKunde"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitNachlieferungKunde"] = (short) dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitNachlieferungKunde");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitNachlieferungArtikel"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitNachlieferungArtikel"] = (short) dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitNachlieferungArtikel");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitIstManuell"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] = dc.DataContainerPosition.GetValue<bool>("BelnetorVerfuegbarkeitIstManuell") ? (short) -1 : (short) 0;

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitPositionDelete"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitPositionDelete"] = dc.DataContainerPosition.GetValue<bool>("BelnetorVerfuegbarkeitPositionDelete") ? (short) -1 : (short) 0;

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitDialogCancel"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitDialogCancel"] = dc.DataContainerPosition.GetValue<bool>("BelnetorVerfuegbarkeitDialogCancel") ? (short) -1 : (short) 0;

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitDialogCancelValue"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitDialogCancelValue"] = (short) dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitDialogCancelValue");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitSetStandardLiefertermin"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitSetStandardLiefertermin"] = dc.DataContainerPosition.GetValue<bool>("BelnetorVerfuegbarkeitSetStandardLiefertermin") ? (short) -1 : (short) 0;

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitInfotextHeader"))
                    dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextHeader"] = dc.DataContainerPosition.GetValue<string>("BelnetorVerfuegbarkeitInfotextHeader");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitInfotextAnnahmeschluss"))
                    dc.Position.GARRITIXProperties.StringValues["BelnetorVerfuegbarkeitInfotextAnnahmeschluss"] = dc.DataContainerPosition.GetValue<string>("BelnetorVerfuegbarkeitInfotextAnnahmeschluss");

                // If the child exists it replaces the stored stock rows. An empty child set turns
                // into null, and the reader maps a stored null back to an empty set.
                Bestand.ArtikelBestandCollection artikelBestand = null;
                if (dc.DataContainerPosition.ContainsChild("BelnetorVerfuegbarkeitBelegPosInfo"))
                {
                    artikelBestand = GarritixProxyHandler.VerfuegbarkeitDataContainerToVerfuegbarkeit(dc.Mandant, dc.Position, dc.DataContainerPosition.GetChild<DataContainerSet>("BelnetorVerfuegbarkeitBelegPosInfo"));
                    dc.Position.GARRITIXProperties.ObjectValues["BelnetorVerfuegbarkeitBelegPosInfo"] = artikelBestand;
                }

                if(dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerModus"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerModus"] =
                        dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitBedarfsdeckerModus");

                if(dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"))
                    dc.Position.GARRITIXProperties.DecimalValues["belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"] =
                        dc.DataContainerPosition.GetValue<decimal>("BelnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce");

                if(dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerLiefertermin"))
                    dc.Position.GARRITIXProperties.StringValues["belnetorVerfuegbarkeitBedarfsdeckerLiefertermin"] =
                            ConversionHelper.ToString(dc.DataContainerPosition.GetValue<DateTime>("BelnetorVerfuegbarkeitBedarfsdeckerLiefertermin").ToString("g"), false);

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitArtikelBestellArtikel"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"] = 
                        (short)dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitArtikelBestellArtikel");

                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitArtikelFertigungArtikel"))
                    dc.Position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"] =
                        (short)dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitArtikelFertigungArtikel");

                if (dc.DataContainerPosition.ContainsField("BelnetorMengeVerfuegbarHeute"))
                    dc.Position.GARRITIXProperties.DecimalValues["BelnetorMengeVerfuegbarHeute"] =
                        dc.DataContainerPosition.GetValue<decimal>("BelnetorMengeVerfuegbarHeute");

                // The request is stored under the key that
                // BedarfsDeckerRequestToBedarfsDeckerRequestDataContainer and BedarfsdeckerManager
                // read. An empty child set stores null there.
                Verfuegbarkeit.BusinessLogic.BedarfsDecker.BedarfsDeckerRequest bedarfsDeckerRequest = null;
                if(dc.DataContainerPosition.ContainsChild("BelnetorVerfuegbarkeitBedarfsDeckerRequest"))
                {
                    bedarfsDeckerRequest = BedarfsDeckerRequestDataContainerToBedarfsDeckerRequest(dc.Mandant, dc.Position, dc.DataContainerPosition.GetChild<DataContainerSet>("BelnetorVerfuegbarkeitBedarfsDeckerRequest"));
                    dc.Position.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitBedarfsdeckerRequest"] = bedarfsDeckerRequest;
                }

                if(dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitCheckAfterTransform"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitCheckAfterTransform"] =
                        dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitCheckAfterTransform");
                
                 if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten"] =
                        dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten");
                
                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse"] =
                        dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse");
                
                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen"] =
                       dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen");
                
                if (dc.DataContainerPosition.ContainsField("BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel"))
                    dc.Position.GARRITIXProperties.IntegerValues["BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel"] =
                      dc.DataContainerPosition.GetValue<int>("BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel");
                
                // Fields without a container value keep their current property values; only the
                // two flags at the top are always overwritten.
                return true;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Walks a parts list and, for each entry, finds its container by uuid in the "Stueckliste"
        /// child of dto. It recurses into subgroups through BelegPositionStueckToContainer,
        /// skipping entries with no matching container. Returns without work when either the list
        /// or the child set is null.
        /// </summary>
        private static void BelegPositionStuecklisteToContainer(BelegStuecklisteCollection stueckliste, DataContainer dto)
        {
            try
            {
                // dto itself must not be null, because GetChild is called on it before the null
                // checks on the lists.
                var dtoStueckliste = dto.GetChild<DataContainerSet>("Stueckliste");
                if (stueckliste == null) return;
                if (dtoStueckliste == null) return;

                foreach (var stck in stueckliste)
                {
                    var dtoStueck = GetStuecklistenElementDataContainer(stck, dtoStueckliste);
                    if (dtoStueck == null)
                        continue; // löschen oder eine anderer Artikel geht nicht!

                    BelegPositionStueckToContainer(stck, dtoStueck);
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Only entries of type Untergruppe that have their own sub-list recurse. The entry's
        /// container is passed as the parent, so the nested "Stueckliste" child is looked up
        /// beneath it and the container tree stays aligned with the parts tree.
        /// </summary>
        private static void BelegPositionStueckToContainer(BelegStueckliste stueck, DataContainer dtoStueck)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Untergruppe && stueck.Stuecklisten != null)
                    BelegPositionStuecklisteToContainer(stueck.Stuecklisten, dtoStueck);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reverse walk matching BelegPositionStuecklisteToContainer. It pairs each parts-list
        /// entry with its container by uuid and descends into subgroups, passing the client
        /// through.
        /// </summary>
        private static void ContainerToBelegPositionStueckliste(Mandant man, BelegStuecklisteCollection stueckliste, DataContainer dto)
        {
            try
            {
                var dtoStueckliste = dto.GetChild<DataContainerSet>("Stueckliste");
                if (stueckliste == null) return;
                if (dtoStueckliste == null) return;

                foreach (var stck in stueckliste)
                {
                    var dtoStueck = GetStuecklistenElementDataContainer(stck, dtoStueckliste);
                    if (dtoStueck == null)
                        continue; // löschen oder eine anderer Artikel geht nicht!

                    ContainerToBelegPositionStueck(man, stck, dtoStueck);
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Like BelegPositionStueckToContainer, it recurses only for Untergruppe entries with a
        /// sub-list, using the entry's own container as the parent.
        /// </summary>
        private static void ContainerToBelegPositionStueck(Mandant man, BelegStueckliste stueck, DataContainer dtoStueck)
        {
            try
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Untergruppe && stueck.Stuecklisten != null)
                    ContainerToBelegPositionStueckliste(man, stueck.Stuecklisten, dtoStueck);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the first container in the set whose UuidValue equals the entry's "$uuid" bag
        /// string. Returns null when the entry has no bag, the bag has no "$uuid", or no live
        /// container matches. Items that are not DataContainer objects are skipped.
        /// </summary>
        private static DataContainer GetStuecklistenElementDataContainer(BelegStueckliste stck, DataContainerSet dtoStuecklisten)
        {
            if (stck.Bag == null)
                return null;

            if (!stck.Bag.ExistParameter("$uuid"))
                return null;

            foreach (var item in dtoStuecklisten)
            {
                var dto = item as DataContainer;
                if (dto == null)
                    continue;

                // Containers marked Deleted are ignored, so an entry whose row was removed on
                // screen gets no match and its callers skip it.
                if (dto.State == DataContainerState.Deleted)
                {
                    continue;
                }

                // A plain string == comparison, so the match is ordinal and case-sensitive.
                if (stck.Bag.StringValues["$uuid"] == dto.UuidValue)
                {
                    return dto;
                }
            }

            return null;
        }

        #endregion

        #region Create Beleg Proxy

        /// <summary>
        /// Routes a proxy service call by its name to BelegServiceCalls, passing the whole context
        /// along. Some keys differ from their method names: FixterminAendern goes to
        /// ChangeFixtermin, RecalcMengeVP to RecalcMengeVerpackung and OCDateAendern to
        /// ChangeOCDate. An invalid context and any handler exception are logged and rethrown.
        /// </summary>
        internal static void HandleBelegProxyServiceCall(IGarritixContext context)
        {
            try
            {
                var dc = context as GarritixContextBelegProxyServiceCall;
                if (dc == null)
                    throw new ArgumentException("GARRITIX-Context ist ungültig.", "context");

                // A switch on a string compares ordinally, so the call name has to match the case
                // exactly.
                switch (dc.ServiceCall)
                {
                    case "LieferterminVerschiebung":
                        ServiceCalls.BelegServiceCalls.LieferterminVerschiebung(dc);
                        break;

                    case "LieferterminUebernehmenBelnetor":
                        ServiceCalls.BelegServiceCalls.LieferterminUebernehmenBelnetor(dc);
                        break;

                    case "FixterminAendern":
                        ServiceCalls.BelegServiceCalls.ChangeFixtermin(dc);
                        break;

                    case "DialogVerfuegbarkeitValidate":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitValidate(dc);
                        break;

                    case "LieferterminFixieren":
                        ServiceCalls.BelegServiceCalls.LieferterminFixieren(dc);
                        break;

                    case "RecalcMengeVP":
                        ServiceCalls.BelegServiceCalls.RecalcMengeVerpackung(dc);
                        break;

                    case "ValidateLieferterminCheck":
                        ServiceCalls.BelegServiceCalls.ValidateLieferterminCheck(dc);
                        break;

                    case "ValidateLieferterminPrepare":
                        ServiceCalls.BelegServiceCalls.ValidateLieferterminPrepare(dc);
                        break;
                        
                    case "OCDateAendern":
                        ServiceCalls.BelegServiceCalls.ChangeOCDate(dc);
                        break;

                    case "DialogVerfuegbarkeitPrepare":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitPrepare(dc);
                        break;

                    case "DialogVerfuegbarkeitUebernahme":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitUebernahme(dc);
                        break;

                    case "DialogVerfuegbarkeitNullmenge":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitNullmenge(dc);
                        break;

                    case "DialogVerfuegbarkeitGetCancelValue":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitGetCancelValue(dc);
                        break;

                    case "DialogVerfuegbarkeitDeletePosition":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitDeletePosition(dc);
                        break;

                    case "DialogVerfuegbarkeitSetStandardLiefertermin":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitSetStandardLiefertermin(dc);
                        break;

                    case "DialogVerfuegbarkeitCreateBedarfsdecker":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitCreateBedarfsdecker(dc);
                        break;
                        
                    case "DialogVerfuegbarkeitNextSelectedPosition":
                        ServiceCalls.BelegServiceCalls.DialogVerfuegbarkeitNextSelectedPosition(dc);
                        break;

                    // An unknown call name is only logged at verbose level. No error is added and
                    // nothing is thrown, so the caller gets no sign that nothing ran.
                    default:
                        Integration.Logging.TraceLog.Logger.Verbose($"Der GarritixContextBelegProxyServiceCall '{dc.ServiceCall}' ist nicht unterstützt.");
                        break;
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }
        
        /// <summary>
        /// Runs after a document transform. It reads the document type's user setting; if the
        /// setting is Keine, it does nothing. Otherwise it validates stock and quantity for each
        /// article position, marks failing positions, and copies one error per failing position
        /// into the document's errors. The document-level flag is set only when the mode is not
        /// NurWarnung. Unlike most handlers here, it does not rethrow exceptions.
        /// </summary>
        internal static void HandleBelegProxyAfterTransform(Mandant mandant, Beleg beleg, Renlarex.OfficeLine.Shared.ApplicationStateInfo errors)
        {
            try
            {
                // Errors are collected separately so the document-level decision below can depend
                // on whether any position failed.
                var tmpErrors = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
                // The user property value is converted to short and cast to the enum. Values with
                // no enum member still cast, and they behave like any mode other than Keine and
                // NurWarnung.
                var prufungVerfugbarkeit = (Enums.PruefungVerfuegbarkeit)ConversionHelper.ToInt16(Integration.Telrirel.BelegartExt.UserProperties(beleg.Belegart, mandant)["USER_PruefeVerfuegbarkeitBelegTransform"].Value);
                if (prufungVerfugbarkeit == Enums.PruefungVerfuegbarkeit.Keine)
                    return;

                foreach (var pos in Extensions.BelegExt.PositionenArtikel(beleg))
                {
                    // Each position gets its own UI helper with the manual flag false and the
                    // check mode BeiPositionenausmengung; the second argument to the validator is
                    // true.
                    var belegPosUi = new UI.VerfuegbarkeitUi(mandant, pos, false, Enums.BelegCheckMode.BeiPositionenausmengung);
                    if (!belegPosUi.ValidateVerfuegbarkeitBestandMenge(pos, true))
                    {
                        tmpErrors.Add(new Renlarex.OfficeLine.Shared.ApplicationStateInfoItem(Renlarex.OfficeLine.Shared.ApplicationStateSeverity.Error)
                        {
                            Number = 25020,
                            Description = $"Pos. {pos.Positionsnummer} (Artikel {pos.Artikelnummer}): Bitte Verfügbarkeit prüfen."
                        });
                        // The position is marked with -1, the same encoding the container mapping
                        // reads as true.
                        pos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitCheckAfterTransform"] = (short)-1;
                    }
                }

                if (tmpErrors.Any())
                {
                    // With NurWarnung, errors are still copied but the document flag stays
                    // untouched. For example, with three positions of which one fails, the
                    // document receives one error and that position is flagged in either mode, but
                    // only the stricter modes also flag the document.
                    if (prufungVerfugbarkeit != Enums.PruefungVerfuegbarkeit.NurWarnung)
                        beleg.GarritixProperties.ShortValues["BelnetorVerfuegbarkeitCheckAfterTransform"] = (short)-1;
                    tmpErrors.CopyTo(beleg.Errors);
                }
            }
            catch (Exception ex)
            {
                // The exception becomes an error entry with number 25020, its message and stack
                // trace, so the transform caller sees it in the document errors instead of a
                // thrown exception.
                Integration.Logging.TraceLog.LogException(ex);
                beleg.Errors.Add(new Renlarex.OfficeLine.Shared.ApplicationStateInfoItem(Renlarex.OfficeLine.Shared.ApplicationStateSeverity.Error)
                {
                    Number = 25020,
                    Description = ex.Message,
                    Source = ex.StackTrace
                });
            }
        }

        /// <summary>
        /// When an article position is added, it reads whether the fixed date changed and stores
        /// that as the position's menu flag. A wrong context type throws, because the check runs
        /// outside the try. Other failures are logged and appended as error 25020 without
        /// cancelling.
        /// </summary>
        internal static void HandleBelegProxyAddArtikelposition(IGarritixContext context)
        {
            var dc = context as GarritixContextBelegPositionProxyAddArtikelposition;
            if (dc == null)
                throw new ArgumentException("GARRITIX-Context ist ungültig.", nameof(context));

            var position = dc.Position;
            try
            {
                var tmpFixterminGeaendert = Verfuegbarkeit.Helpers.BelegHelper.GetBelegPositionFixterminGeaendert(position);
                Helpers.BelegHelper.SetBelegPositionMenuFixterminGeaendertFlag(position, tmpFixterminGeaendert);
            }
            catch(Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                dc.Errors.AppendError(25020, ex.Message);
            }
        }

        /// <summary>
        /// Before saving, it checks the delivery dates through BasicFunctions.ValidateLiefertermin.
        /// If the check passes, the save continues untouched. If it fails or throws, the handler
        /// logs, appends error 25020 and sets Cancel, which stops the save. A wrong context type
        /// throws before the try.
        /// </summary>
        internal static void HandleBelegProxyBeforeSave(IGarritixContext context)
        {
            var dc = context as GarritixContextBelegProxyBeforeSave;
            if (dc == null)
                throw new ArgumentException("GARRITIX-Context ist ungültig.", nameof(context));

            var beleg = dc.Beleg;
            try
            {
                if(Verfuegbarkeit.Helpers.BasicFunctions.ValidateLiefertermin(dc.Mandant, beleg))
                    return;
                
                // The same resource message is logged and shown to the user, so the log and the
                // error list carry identical text.
                Integration.Logging.TraceLog.LogError(Verfuegbarkeit.Properties.Resources.ErrBelegPositionLiefertermineVerschiedenOhneNachlieferung);
                dc.Errors.AppendError(25020,
                    Verfuegbarkeit.Properties.Resources.ErrBelegPositionLiefertermineVerschiedenOhneNachlieferung);
                dc.Cancel = true;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                dc.Errors.AppendError(25020, ex.Message);
                dc.Cancel = true;
            }
        }

        /// <summary>
        /// After a save, it clears first the stored demand-cover request and then the demand cover
        /// itself from the document. If the first call throws, the second does not run; the failure
        /// is logged, appended as error 25020 and Cancel is set.
        /// </summary>
        internal static void HandleBelegProxyAfterSave(IGarritixContext context)
        {
            var dc = context as GarritixContextBelegProxyAfterSave;
            if (dc == null)
                throw new ArgumentException("GARRITIX-Context ist ungültig.", nameof(context));

            var beleg = dc.Beleg;
            try
            {
                Verfuegbarkeit.BusinessLogic.BedarfsdeckerManager.ClearBedarfsdeckerRequest(beleg);
                Verfuegbarkeit.BusinessLogic.BedarfsdeckerManager.ClearBedarfsdecker(beleg);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                dc.Errors.AppendError(25020, ex.Message);
                dc.Cancel = true;
            }
        }

        #endregion

        #region GARRITIX DataContainerToVerfuegbarkeit / ...

        /// <summary>
        /// Builds one container per stored stock row of the position, holding date, available
        /// stock, producible stock, the derived available value, base unit and decimal places.
        /// Returns an empty set when nothing, or null, is stored. For "Verfuegbar", when
        /// OneChargePossible is false the running total AvailableBestandSum is used; otherwise the
        /// larger of available and producible stock is used. For example, available 5 and
        /// producible 8 give 8, while equal values give the producible one.
        /// </summary>
        internal static DataContainerSet VerfuegbarkeitToVerfuegbarkeitDataContainer(Mandant mandant, BelegPosition position)
        {
            try
            {
                bool posVerfuegbarkeitIstManuell = false;
                // The manual flag uses the same -1 encoding as the container mapping and picks how
                // the UI helper is built; it is false when the property is missing.
                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitIstManuell"))
                    posVerfuegbarkeitIstManuell = position.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitIstManuell"] == -1;
                var vu = new UI.VerfuegbarkeitUi(mandant, position, posVerfuegbarkeitIstManuell);

                Bestand.ArtikelBestandCollection artikelBestand = new Bestand.ArtikelBestandCollection();
                // The stored object is cast directly, so an object of another type throws
                // InvalidCastException, which is logged and rethrown. A stored null falls through
                // to the empty-set return below.
                if (position.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitBelegPosInfo"))
                    artikelBestand = (Bestand.ArtikelBestandCollection)position.GARRITIXProperties.ObjectValues["BelnetorVerfuegbarkeitBelegPosInfo"];

                var dtoArtikelBestaende = new DataContainerSet();
                if (artikelBestand == null)
                    return dtoArtikelBestaende;

                foreach (var artbestand in artikelBestand)
                {
                    var dtoArtikelBestand = new DataContainer();
                    dtoArtikelBestand.Fill("Datum", artbestand.Datum);
                    dtoArtikelBestand.Fill("Bestand", artbestand.AvailableBestand);
                    dtoArtikelBestand.Fill("Produzierbar", artbestand.ProducibleBestand);
                    // OneChargePossible is asked once per row with the same position, so every row
                    // of one position uses the same branch.
                    if (!vu.OneChargePossible(position))
                    {
                        dtoArtikelBestand.Fill("Verfuegbar", artbestand.AvailableBestandSum);
                    }
                    else
                    {
                        if (artbestand.AvailableBestand > artbestand.ProducibleBestand)
                            dtoArtikelBestand.Fill("Verfuegbar", artbestand.AvailableBestand);
                        else
                            dtoArtikelBestand.Fill("Verfuegbar", artbestand.ProducibleBestand);
                    }
                    dtoArtikelBestand.Fill("Mengeneinheit", position.BasisMengeneinheit);
                    dtoArtikelBestand.Fill("Dezimalstellen", ConversionHelper.ToInt32(position.MengeBasisNks));
                    // KeyValue is the Base64 text of the row's collection key. UuidValue is a
                    // fresh Guid, so each build gives the same row a different uuid.
                    dtoArtikelBestand.KeyValue = artbestand.CollectionKey.ToString().Base64Encode();
                    dtoArtikelBestand.UuidValue = Guid.NewGuid().ToString();
                    if (!dtoArtikelBestaende.Contains(dtoArtikelBestand))
                        dtoArtikelBestaende.Add(dtoArtikelBestand);
                }

                return dtoArtikelBestaende;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Turns the screen's stock-row set back into a stock collection for the position. It
        /// returns null for an empty set. Otherwise it takes the article number and variant from
        /// the position, the date and the two stock values from each container, and skips
        /// duplicates.
        /// </summary>
        internal static Bestand.ArtikelBestandCollection VerfuegbarkeitDataContainerToVerfuegbarkeit(Mandant mandant, BelegPosition position, DataContainerSet dtoArtikelBestaende)
        {
            try
            {
                Bestand.ArtikelBestandCollection artikelBestand = null;
                if (dtoArtikelBestaende.Count > 0)
                {
                    artikelBestand = new Bestand.ArtikelBestandCollection();
                    foreach (DataContainer item in dtoArtikelBestaende)
                    {
                        var artbestand = new Bestand.Artikelbestand
                        {
                            Artikelnummer = position.Artikelnummer,
                            AuspraegungId = position.AuspraegungsHandle,
                            Datum = ConversionHelper.ToDateTime(item.GetValue<DateTime>("Datum")),
                            AvailableBestand = ConversionHelper.ToDecimal(item.GetValue<decimal>("Bestand")),
                            ProducibleBestand = ConversionHelper.ToDecimal(item.GetValue<decimal>("Produzierbar"))
                        };
                        var verfuegbar = ConversionHelper.ToDecimal(item.GetValue<decimal>("Verfuegbar"));
                        var mengeneinheit = ConversionHelper.ToString(item.GetValue<string>("Mengeneinheit"));
                        var decimalstellen = ConversionHelper.ToInt32(item.GetValue<int>("Dezimalstellen"));
                        // Rows with a collection key already taken are dropped, so with duplicate
                        // keys the first container in the set wins.
                        if (!artikelBestand.Any(p => p.CollectionKey == artbestand.CollectionKey))
                            artikelBestand.Add(artbestand);
                    }
                }

                return artikelBestand;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Builds a set holding at most one container, with the mode of the position's stored
        /// demand-cover request and its done flag. The set is empty when BedarfsdeckerManager
        /// reports no request or the stored object is null.
        /// </summary>
        internal static DataContainerSet BedarfsDeckerRequestToBedarfsDeckerRequestDataContainer(Mandant mandant, BelegPosition position)
        {
            try
            {
                var dtoBedarfsDeckerRequest = new DataContainerSet();
                if(Verfuegbarkeit.BusinessLogic.BedarfsdeckerManager.HatBedarfsDeckerRequest(position) == false)
                    return dtoBedarfsDeckerRequest;

                // Read under the same property key that ContainerToBelegPosition writes when it
                // stores a parsed request.
                var request = (Verfuegbarkeit.BusinessLogic.BedarfsDecker.BedarfsDeckerRequest)position.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitBedarfsdeckerRequest"];
                if(null == request)
                    return dtoBedarfsDeckerRequest;

                var dtoBedarfsDeckerRequestContainer = new DataContainer();
                dtoBedarfsDeckerRequestContainer.Fill("BedarfsdeckerModus", request.BedarfsdeckerModus);
                dtoBedarfsDeckerRequestContainer.Fill("IstErledigt", ConversionHelper.ToDBBoolean(request.IstErledigt));
                // KeyValue is the Base64 text of the mode's ToString result; UuidValue is a new
                // Guid on every build.
                dtoBedarfsDeckerRequestContainer.KeyValue = request.BedarfsdeckerModus.ToString().Base64Encode();
                dtoBedarfsDeckerRequestContainer.UuidValue = Guid.NewGuid().ToString();
                if(!dtoBedarfsDeckerRequest.Contains(dtoBedarfsDeckerRequestContainer))
                    dtoBedarfsDeckerRequest.Add(dtoBedarfsDeckerRequestContainer);
                
                return dtoBedarfsDeckerRequest;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Parses the request set back into a request object, returning null for an empty set. For
        /// the one-container set that BedarfsDeckerRequestToBedarfsDeckerRequestDataContainer
        /// produces, the result carries that container's mode and done flag.
        /// </summary>
        internal static Verfuegbarkeit.BusinessLogic.BedarfsDecker.BedarfsDeckerRequest BedarfsDeckerRequestDataContainerToBedarfsDeckerRequest(Mandant mandant, BelegPosition position, DataContainerSet dtoBedarfsDeckerRequest)
        {
            try
            {
                Verfuegbarkeit.BusinessLogic.BedarfsDecker.BedarfsDeckerRequest bedarfsDeckerRequest = null;
                if(dtoBedarfsDeckerRequest.Count > 0)
                {
                    bedarfsDeckerRequest = new Verfuegbarkeit.BusinessLogic.BedarfsDecker.BedarfsDeckerRequest();
                    foreach (DataContainer item in dtoBedarfsDeckerRequest)
                    {
                         bedarfsDeckerRequest = new Verfuegbarkeit.BusinessLogic.BedarfsDecker.BedarfsDeckerRequest
                         {
                             BedarfsdeckerModus = (Enums.BedarfsdeckerModus)ConversionHelper.ToInt32(item.GetValue<int>("BedarfsdeckerModus")),
                             IstErledigt = ConversionHelper.ToBoolean(item.GetValue<bool>("IstErledigt"))
                         };
                    }
                }
               
                return bedarfsDeckerRequest;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion
    }
}
