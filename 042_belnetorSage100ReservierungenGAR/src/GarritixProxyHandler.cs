/*
 * Moves reservation data between sales documents, production documents and the data containers
 * exchanged with the client, and dispatches named service calls to the reservation helper classes.
 * Most entry points cast the incoming context with `as` and throw an ArgumentException when it has
 * the wrong type; the two service-call dispatchers use a direct cast instead. The ...ToContainer
 * methods write several things into the containers: the current reservation list, the Load list,
 * the info list and many helper properties, per position and per bill-of-materials element. The
 * Container... methods read the same field names back, so both directions must keep their names
 * and value types in step. Bill-of-materials elements and production positions are matched to
 * their containers through a "$uuid" bag value. Exceptions are logged and rethrown, except in the
 * two dispatchers, which log them and append error 25020 to the context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Services;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Wawi.ValidationEngine;
using Renlarex.OfficeLine.Pps.RealTimeData;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System.Diagnostics;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Const;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Reservierungen.RealTimeData.Helper;
using belnetor.Sage100.Reservierungen.ReservierungErfassung;
using belnetor.Sage100.Reservierungen.RealTimeData.ServiceCalls;
using static belnetor.Shared.FromSage.StringExpression;
using UserDefinedField = belnetor.Shared.Data.UserDefinedField;

namespace belnetor.Sage100.Reservierungen.GARRITIX
{
    /// <summary>
    /// GARRITIXProxyHandler für Vertriebsbelege
    /// </summary>
    public static class GarritixProxyHandler
    {
        /// <summary>
        /// Mit HandleVkBelegProxyAfterLoad die Reservierung laden
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool HandleVkBelegProxyAfterLoad(IGarritixContext context)
        {
            try
            {
                // The `as ... ?? throw` form turns a null context, or a context of any other type,
                // into an ArgumentException at once. Without it, a NullReferenceException would
                // occur later on ctx.Mandant.
                var ctx = context as GarritixContextBelegProxyAfterLoad ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));
                // The load work is delegated to the helper, which receives the client and the
                // document. The fully qualified name pins the call to the ErfassungsHelper in the
                // RealTimeData.Helper namespace.
                belnetor.Sage100.Reservierungen.RealTimeData.Helper.ErfassungsHelper.BelegProxyLoad(ctx.Mandant, ctx.Beleg);
                // The method returns true on every path that completes; a failure reaches the
                // caller as an exception, never as false.
                return true;

            }
            catch (Exception ex)
            {
                // The exception is logged before it propagates, so the log holds it even if the
                // caller swallows it.
                TraceLog.LogException(ex);
                // A bare `throw;` rethrows the same exception object and keeps its original stack
                // trace, which `throw ex;` would reset.
                throw;
            }
        }


        #region RealTime GARRITIX Belege

        /// <summary>
        /// ServiceCalls abfangen
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns></returns>
        internal static void HandleBelegProxyServiceCall(IGarritixContext context)
        {
            // The cast sits outside the try block. A context of another type therefore throws
            // InvalidCastException straight to the caller instead of being turned into an appended
            // error below.
            var ctx = (GarritixContextBelegProxyServiceCall)context;

            try
            {
                // The string name of the service call selects the action. A name not listed here
                // matches no case and the method returns without doing anything or logging; the
                // production-document dispatcher further down logs a warning in that situation.
                switch (ctx.ServiceCall)
                {
                    // This case prepares reservation capture for a sales document. It reads the
                    // capture mode, optionally fills an empty selection, and then runs four
                    // preparation steps whose order matters because the first step builds the
                    // parameter object the later steps use.
                    case "abaReservierungenPrepareBeforeErfassung":

                        // The parameter name is compared case-insensitively by lowering both
                        // sides. If several parameters share the name, First takes the first one.
                        // If none exists, the input becomes an empty string, so the Contains check
                        // below is false and the mode falls back to -1.
                        var erfassungsModeInput = ctx.NamedParameters.Any(p => p.Name.ToLower() == "FunctionCallParameter3".ToLower())
                            ? ConversionHelper.ToString(ctx.NamedParameters.First(p => p.Name.ToLower() == "FunctionCallParameter3".ToLower()).Value)
                            : "";

                        // The mode name is searched for in the lowered input. When it is absent
                        // the mode is -1. When it is present, GetParameter extracts its value with
                        // "-1" as the default and ToInt16 converts that value. Example: an input
                        // without the mode name yields -1; an input naming the mode with value 1
                        // yields 1.
                        var modeInput = !erfassungsModeInput.ToLower().Contains("ReservierungErfassungModus".ToLower())
                            ? -1
                            : erfassungsModeInput.ToLower().GetParameter("ReservierungErfassungModus".ToLower(), "-1").ToInt16();

                        // The short is cast to the enum without a range check, so -1 or any number
                        // that has no named member is passed on unchanged to
                        // PrepareReservierungenInfoAbf below.
                        ReservierungErfassungModus erfassungsMode = (ReservierungErfassungModus)modeInput;

                        // Only in selected-positions mode is the selection inspected. When the
                        // user has selected nothing, every eligible position is selected
                        // automatically, so the later steps do not run on an empty selection.
                        if (erfassungsMode == ReservierungErfassungModus.NurSelektiertePositionen)
                        {
                            // The helper returns the positions that are currently selected.
                            // AddRange below requires the result to be a List, so any change to
                            // the helper's return type affects this code.
                            var pos = ErfassungsHelper.GetSelectedBelegPositionen(ctx.Beleg);

                            if (!pos.Any())
                            {
                                // Eligible positions are material positions with a positive base
                                // quantity that are not flagged as deleted. A position whose bag
                                // has no IsDeleted entry counts as not deleted. Example: a
                                // material position with MengeBasis 5 and no IsDeleted entry is
                                // added; one with MengeBasis 0 is not.
                                pos.AddRange(ctx.Beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Material 
                                                                             && p.MengeBasis > 0
                                                                             && (!p.Bag.ExistParameter("IsDeleted") || !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"]))));
                                // Each added position gets IsSelected = 1 in its bag. The flag
                                // stays on the document objects after this call and is not reset
                                // here.
                                pos.ForEach(p => p.Bag.ShortValues["IsSelected"] = 1);
                            }                            
                        }

                        // The capture parameter object is built first, because the info and
                        // position-info steps below take it as input. Moving this call after them
                        // would leave them without parameters.
                        var reservierungErfassungsParameter = BelegServiceCalls.PrepareReservierungenErfassungsParameter(ctx.Mandant, ctx.Beleg);
                        // The capture key is prepared before the info lists are built, so the info
                        // preparation finds the key already on the document.
                        BelegServiceCalls.PrepareReservierungenErfassungsKey(ctx.Mandant, ctx.Beleg);
                        // The info preparation is the only step that receives the capture mode
                        // read above, including the -1 fallback.
                        BelegServiceCalls.PrepareReservierungenInfoAbf(ctx.Mandant, ctx.Beleg, reservierungErfassungsParameter, erfassungsMode);
                        // Position information is prepared last, with the same parameter object
                        // that the info step used.
                        BelegServiceCalls.PrepareAbfPositionInfo(ctx.Mandant, ctx.Beleg, reservierungErfassungsParameter);
                        break;

                    // This is the bill-of-materials variant. It prepares no capture key and reads
                    // no capture mode.
                    case "abaReservierungenPrepareBeforeErfassungStueckliste":
                        // The variable is declared in the first case section; C# scopes it to the
                        // whole switch block, and it is assigned here before use, which the
                        // compiler requires.
                        reservierungErfassungsParameter = BelegServiceCalls.PrepareReservierungenErfassungsParameter(ctx.Mandant, ctx.Beleg);
                        // The bill-of-materials info is built before the bill-of-materials
                        // position info, mirroring the order of the sales-position case above.
                        BelegServiceCalls.PrepareReservierungenInfoAbfStueck(ctx.Mandant, ctx.Beleg, reservierungErfassungsParameter);
                        BelegServiceCalls.PrepareAbfPositionStuecklisteInfo(ctx.Mandant, ctx.Beleg, reservierungErfassungsParameter);
                        break;

                    // This case runs after capture has finished and applies the captured
                    // reservations for the document through the Abf helper.
                    case "abaReservierungenPrepareAfterErfassung":
                        BelegServiceCalls.ExecuteReservierungenAbf(ctx.Mandant, ctx.Beleg);
                        break;

                    // After bill-of-materials capture, this case moves the element-level info into
                    // the position-level reservation info.
                    case "abaReservierungenPrepareAfterErfassungStueckliste":
                        BelegServiceCalls.StueckReservierungInfoToPosReservierungInfo(ctx.Mandant, ctx.Beleg);
                        break;

                    // When the document is discarded, reservation data tied to it is handled by
                    // AfterBelegVerwerfen, which receives the client and the document.
                    case "abaReservierungenAfterBelegVerwerfen":
                        BelegServiceCalls.AfterBelegVerwerfen(ctx.Mandant, ctx.Beleg);
                        break;

                    // This case refreshes the causer entries of the document's reservation info
                    // lists.
                    case "abaReservierungenVerursacherAktualisieren":
                        BelegServiceCalls.ReservierungenInfoVerursacherAktualisieren(ctx.Mandant, ctx.Beleg);
                        break;
                }
            }
            catch (Exception ex)
            {
                // The exception is logged first; unlike the other handlers it is not rethrown
                // afterwards.
                TraceLog.LogException(ex);
                // The failure is recorded on the context with code 25020 and the exception
                // message, so callers must check ctx.Errors to notice it. Any steps in the case
                // after the failing call are skipped.
                ctx.Errors.AppendError(25020, ex.Message);
            }
        }

        /// <summary>
        /// AfterSave: Reservierungen tempKeys und Abf-Key-Felder aktualisieren
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        internal static void HandleVkBelegAfterSave(IGarritixContext context)
        {
            try
            {
                // This uses `as` with an explicit null check, which gives the same result as the
                // `?? throw` form used by the other handlers.
                GarritixContextBelegProxyAfterSave ctx = context as GarritixContextBelegProxyAfterSave;

                if (ctx == null)
                    throw new ArgumentException("GarritixContext ungültig.", nameof(context));


                // Only positions of type Material or Fremdartikelstueckliste are processed;
                // positions of any other type keep their Load lists unchanged.
                foreach (BelegPosition pos in ctx.Beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Material || p.Positionstyp == Positionstyp.Fremdartikelstueckliste))
                {
                    // After saving, the current reservation list of each processed position, and
                    // of its bill-of-materials elements, becomes its Load list. A later comparison
                    // therefore starts from the saved state.
                    SetLoadCollections(pos);
                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Nach erfolgreicher Aktualisierung über das Dispositionsmodul...
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        internal static void HandleVkBelegProxyAfterTransform(IGarritixContext context)
        {
            try
            {
                // The context must be the after-transform type; any other type, or null, raises an
                // ArgumentException.
                var ctx = context as GarritixContextBelegProxyAfterTransform ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));
                // The document's existing capture key is reused when one exists, so reservations
                // captured earlier keep their key.
                string erfassungsKey = ReservierungsFunctions.GetBelegErfassungsKey(ctx.Beleg);

                // A null, empty or whitespace-only key is replaced by a new key created for the
                // client.
                if (String.IsNullOrWhiteSpace(erfassungsKey))
                    erfassungsKey = ReservierungsFunctions.CreateErfassungsKey(ctx.Mandant);

                // The key is written back even when it was read unchanged, so afterwards the
                // document holds a non-blank key in both cases.
                ReservierungsFunctions.SetBelegErfassungsKey(ctx.Beleg, erfassungsKey);

                // The effect setting determines whether anything more happens. Only a temporary
                // effect leads to the per-position key updates below; any other effect ends the
                // method after the document key has been set.
                ReservierungWirkung wirkung = ReservierungDataAbf.GetWirkung(ctx.Mandant, ctx.Beleg);

                if (wirkung == ReservierungWirkung.Temporaer)
                {
                    // Every position is visited regardless of its type. For a position that has no
                    // matching reservations, empty lists are passed to the three calls below.
                    foreach (BelegPosition pos in ctx.Beleg.Positionen)
                    {
                        // The position gets its own capture key only if it has none yet, so
                        // existing position keys are left alone.
                        ReservierungsFunctions.SetBelegPositionErfassungsKeyIfEmpty(ctx.Mandant, pos);

                        // A fresh list is created for each position, so reservations from one
                        // position never reach the save of another.
                        ReservierungenList resList = new ReservierungenList();
                        // The reservations are looked up by the position's process-position
                        // handle, with DispositionsTyp.Nichts and three zero arguments.
                        ReservierungData.GetList(ctx.Mandant, DispositionsTyp.Nichts, 0, 0, 0, pos.VorgangspositionsHandle).ForEach(r =>
                        {
                            // Only temporary reservations are stamped and collected; all other
                            // reservations of the position are neither changed nor saved here.
                            if (r.ReservierungWirkung == ReservierungWirkung.Temporaer)
                            {
                                // Each temporary reservation receives the document capture key
                                // determined above, which ties it to this document's capture.
                                r.ErfassungsKey = erfassungsKey;
                                r.IstTemporaer = true;
                                resList.Add(r);
                            }
                        });
                        // Keys on the position are updated from the stamped list before the list
                        // is saved.
                        ReservierungDataAbf.UpdateKeys(ctx.Mandant, pos, resList);
                        // The stamped reservations are saved with a false flag. When no
                        // reservation matched, an empty list is passed.
                        ReservierungData.Save(ctx.Mandant, resList, false);
                        // The position's Abf list is set to the same list object that was just
                        // saved.
                        ReservierungDataAbf.SetAbf(ctx.Mandant, pos, resList);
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
        /// Lade LoadCollections in Abf
        /// </summary>
        /// <param name="pos"></param>
        private static void SetLoadCollections(BelegPosition pos)
        {
            // For a variable bill of materials, the elements are processed first. The position's
            // own list is still copied afterwards, unlike the element overload, which copies lists
            // only for non-variable elements.
            if (pos.Stuecklistentyp == Stuecklistentyp.Variabel)
            {
                foreach (BelegStueckliste stck in pos.Stueckliste)
                {
                    // This calls the element overload, which descends further into nested variable
                    // elements.
                    SetLoadCollections(stck);
                }
            }
            // Original
            ReservierungenList liste = ReservierungsFunctions.GetReservierungenAbf(pos);
            // The `?.` operator keeps a null list as null. Otherwise the Load slot receives the
            // object returned by Clone instead of the same reference as the current list, so later
            // changes to one list do not show up through the other.
            liste = liste?.Clone();
            // The true argument selects the Load slot; the current list stays untouched.
            ReservierungsFunctions.SetReservierungenAbf(pos, liste, true);
        }


        /// <summary>
        /// Stücklistenelemente: Lade LoadCollections in Abf
        /// </summary>
        /// <param name="stck"></param>
        private static void SetLoadCollections(BelegStueckliste stck)
        {
            // A variable element only passes the work down to its sub-elements and keeps no Load
            // list of its own; leaf elements take the else branch.
            if(stck.Stuecklistentyp == Stuecklistentyp.Variabel)
            {
                foreach (BelegStueckliste stck2 in stck.Stuecklisten)
                {
                    SetLoadCollections(stck2);
                }
            }
            else
            {
                // original store to loadCollections
                ReservierungenList liste = ReservierungsFunctions.GetReservierungenAbf(stck);
                // The same Clone-with-null-pass-through rule as for positions applies to leaf
                // elements.
                liste = liste?.Clone();
                ReservierungsFunctions.SetReservierungenAbf(stck, liste, true);
            }
        }

        #endregion


        #region Belegtabelle und Belegpositionen


        /// <summary>
        /// Ziehe Abf-Liste auf die Belegebene in die DataContainer-Liste
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool BelegToContainer(IGarritixContext context)
        {
            try
            {
                // The context must be the document-to-container type, otherwise an
                // ArgumentException is raised.
                var ctx = context as GarritixContextBelegProxyBelegToContainer ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // The flag lives in GarritixProperties, which are not sent to the web app, so it is
                // copied into its own container field.
                string key = "belnetorIstReservierung";

                // ctx.Beleg.GarritixProperties wird NICHT auf die Webapp gesendet !!!!
                if (ctx.Beleg.GarritixProperties.ExistParameter(key))
                {
                    // The short flag value is converted to a boolean. When the parameter is
                    // missing, false is written instead, so the container always carries the
                    // field.
                    ctx.DataContainer.Fill("BelnetorIstReservierung", ctx.Beleg.GarritixProperties.ShortValues[key].ToBoolean());
                }
                else
                    ctx.DataContainer.Fill("BelnetorIstReservierung", Convert.ToBoolean(0));


                // The document key is written under belnetorReservierungenErfassungsKey, which is
                // the name ContainerToBeleg reads it back from.
                var erfassungsKey = ReservierungsFunctions.GetBelegErfassungsKey(ctx.Beleg);
                ctx.DataContainer.Fill("belnetorReservierungenErfassungsKey", erfassungsKey);


                // Reservierung werden nicht gezogen (für die Erfasung auch nicht notwendig)
                var erfassungsParameter = ReservierungsFunctions.GetBelegErfassungsParameter(ctx.Beleg);
                // A null or whitespace-only parameter string becomes empty. Example: a value of
                // three spaces is written as "".
                if (String.IsNullOrWhiteSpace(erfassungsParameter))
                    erfassungsParameter = "";
                // ContainerToBeleg applies the same blank-to-empty rule when it reads this field
                // back.
                ctx.DataContainer.Fill("BelnetorReservierungenErfassungsParameter", erfassungsParameter);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Ziehe Abf-Liste auf die Belegpositionsebene in die DataContainer-Liste
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool BelegPositionToContainer(IGarritixContext context)
        {
            try
            {
                // The context must be the position-to-container type, otherwise an
                // ArgumentException is raised.
                var ctx = context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                Mandant mandant = ctx.Mandant;
                Beleg beleg = ctx.Beleg;             
                BelegPosition pos = ctx.Position;
                Renlarex.Core.Data.DataContainer dtoPos = ctx.DataContainerPosition;
                // The position key is passed to every nested converter below, where it becomes
                // part of the info containers' KeyValue.
                string key = ReservierungsFunctions.GetBelegPositionErfassungsKey(pos);
                // ConversionHelper.ToString converts the key before it is written to the
                // container.
                dtoPos.Fill("abaReservierungErfassungsKey", ConversionHelper.ToString(key));

                ReservierungenList res;
                // A null current list is replaced by an empty list, so SetChild always receives a
                // set and the client sees an empty collection instead of a missing one.
                res = ReservierungsFunctions.GetReservierungenAbf(pos) ?? new ReservierungenList();
                // The current reservations go to BelnetorReservierungen; ContainerToBelegPosition
                // reads this child name back.
                dtoPos.SetChild("BelnetorReservierungen", ReservierungenToResevierungenDataContainer(mandant, res, key));
                // The true argument reads the Load list, the copy that HandleVkBelegAfterSave
                // stores after saving.
                res = ReservierungsFunctions.GetReservierungenAbf(pos, true) ?? new ReservierungenList();
                // The Load list is written to a separate child, so both versions of the list reach
                // the client side.
                dtoPos.SetChild("BelnetorReservierungenLoad", ReservierungenToResevierungenDataContainer(mandant, res, key));

                // Infos
                ReservierungenInfoList resInfoList;
                // A null info list is replaced by an empty one before conversion, so the info
                // child is always present.
                resInfoList = ReservierungsFunctions.GetReservierungenInfoAbf(pos) ?? new ReservierungenInfoList();
                // Each info becomes a container with nested collections; see
                // ReservierungenInfoToResevierungenInfoDataContainer.
                dtoPos.SetChild("BelnetorReservierungenInfo", ReservierungenInfoToResevierungenInfoDataContainer(mandant, resInfoList, key));

                // Stückliste
                if (pos.Stuecklistentyp == Stuecklistentyp.Variabel)
                {
                    // A variable bill of materials with a null element collection is skipped here;
                    // the helper would also return early on a null collection.
                    if (pos.Stueckliste != null)
                    {
                        // The element containers are walked twice. The false flag looks up the
                        // "Stueckliste" set and the true flag looks up "StuecklisteLoad". Each
                        // leaf element writes both its current and its Load reservations in either
                        // pass.
                        BelegPositionStuecklisteToContainer(mandant, pos.Stueckliste, dtoPos, false, 1, key);
                        BelegPositionStuecklisteToContainer(mandant, pos.Stueckliste, dtoPos, true, 1, key);
                    }
                }

                // Stückinfos
                ReservierungenInfoList resInfoListStueck = new ReservierungenInfoList();
                // The element info lives in ObjectValues. The `as` cast yields null when the
                // stored object is not a ReservierungenInfoList, and the converter then returns an
                // empty set.
                if(pos.GARRITIXProperties.ExistParameter("BelnetorReservierungenInfoStueck"))
                    resInfoListStueck = pos.GARRITIXProperties.ObjectValues["BelnetorReservierungenInfoStueck"] as ReservierungenInfoList;
                // The element info list is written at position level under its own child name,
                // which ContainerToBelegPosition reads back.
                dtoPos.SetChild("BelnetorReservierungenInfoStueck", ReservierungenInfoToResevierungenInfoDataContainer(mandant, resInfoListStueck, key));

                // Hilsparameter
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungBelegInfo"))
                    dtoPos.Fill("abaReservierungBelegInfo", pos.GARRITIXProperties.StringValues["abaReservierungBelegInfo"]);
                else
                    dtoPos.Fill("abaReservierungBelegInfo", string.Empty);
                // Each helper property is copied into a container field of the same name. When the
                // property is missing, a typed default is written: an empty string, integer 0 or
                // decimal 0. As a result the container carries every helper field for each
                // position.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungPosInfo"))
                    dtoPos.Fill("abaReservierungPosInfo", pos.GARRITIXProperties.StringValues["abaReservierungPosInfo"]);
                else
                    dtoPos.Fill("abaReservierungPosInfo", string.Empty);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungPosStueckInfo"))
                    dtoPos.Fill("abaReservierungPosStueckInfo", pos.GARRITIXProperties.StringValues["abaReservierungPosStueckInfo"]);
                else
                    dtoPos.Fill("abaReservierungPosStueckInfo", string.Empty);
                // Integer properties are read from IntegerValues. Whatever sets the property must
                // have stored it there, or ExistParameter can be true while this dictionary lookup
                // fails.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungChargenpflicht"))
                    dtoPos.Fill("abaReservierungChargenpflicht", pos.GARRITIXProperties.IntegerValues["abaReservierungChargenpflicht"]);
                else
                    dtoPos.Fill("abaReservierungChargenpflicht", 0);
                // Decimal properties come from DecimalValues, and their default is cast to decimal
                // so the container field keeps one value type.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungSumMengeReserviert"))
                    dtoPos.Fill("abaReservierungSumMengeReserviert", pos.GARRITIXProperties.DecimalValues["abaReservierungSumMengeReserviert"]);
                else
                    dtoPos.Fill("abaReservierungSumMengeReserviert", (decimal)0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungMengeVorPosOffen"))
                    dtoPos.Fill("abaReservierungMengeVorPosOffen", pos.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"]);
                else
                    dtoPos.Fill("abaReservierungMengeVorPosOffen", (decimal)0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungHinweisMengeReserviert"))
                    dtoPos.Fill("abaReservierungHinweisMengeReserviert", pos.GARRITIXProperties.StringValues["abaReservierungHinweisMengeReserviert"]);
                else
                    dtoPos.Fill("abaReservierungHinweisMengeReserviert", string.Empty);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungHinweisStueckliste"))
                    dtoPos.Fill("abaReservierungHinweisStueckliste", pos.GARRITIXProperties.StringValues["abaReservierungHinweisStueckliste"]);
                else
                    dtoPos.Fill("abaReservierungHinweisStueckliste", string.Empty);
                // The check flag is written as an integer with default 0. ContainerToBelegPosition
                // writes it back only when the field exists.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungCheckKundenAnalysen"))
                    dtoPos.Fill("abaReservierungCheckKundenAnalysen", pos.GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"]);
                else
                    dtoPos.Fill("abaReservierungCheckKundenAnalysen", 0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungShowReservierungenVorhanden"))
                    dtoPos.Fill("abaReservierungShowReservierungenVorhanden", pos.GARRITIXProperties.IntegerValues["abaReservierungShowReservierungenVorhanden"]);
                else
                    dtoPos.Fill("abaReservierungShowReservierungenVorhanden", 0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungSortierung"))
                    dtoPos.Fill("abaReservierungSortierung", pos.GARRITIXProperties.StringValues["abaReservierungSortierung"]);
                else
                    dtoPos.Fill("abaReservierungSortierung", string.Empty);
                // This integer flag defaults to 0 when it is missing.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungSaveAndSkipUserConfig"))
                    dtoPos.Fill("abaReservierungSaveAndSkipUserConfig", pos.GARRITIXProperties.IntegerValues["abaReservierungSaveAndSkipUserConfig"]);
                else
                    dtoPos.Fill("abaReservierungSaveAndSkipUserConfig", 0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungStuecklisteElement"))
                    dtoPos.Fill("abaReservierungStuecklisteElement", pos.GARRITIXProperties.StringValues["abaReservierungStuecklisteElement"]);
                else
                    dtoPos.Fill("abaReservierungStuecklisteElement", string.Empty);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungPosStuecklisteAufgeloest"))
                    dtoPos.Fill("abaReservierungPosStuecklisteAufgeloest", pos.GARRITIXProperties.StringValues["abaReservierungPosStuecklisteAufgeloest"]);
                else
                    dtoPos.Fill("abaReservierungPosStuecklisteAufgeloest", string.Empty);
                // The element count and the element number below are both integers and default to
                // 0.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungStuecklisteElementeAnzahl"))
                    dtoPos.Fill("abaReservierungStuecklisteElementeAnzahl", pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeAnzahl"]);
                else
                    dtoPos.Fill("abaReservierungStuecklisteElementeAnzahl", 0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungStuecklisteElementeNummer"))
                    dtoPos.Fill("abaReservierungStuecklisteElementeNummer", pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeNummer"]);
                else
                    dtoPos.Fill("abaReservierungStuecklisteElementeNummer", 0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungStuecklisteElementMenge"))
                    dtoPos.Fill("abaReservierungStuecklisteElementMenge", pos.GARRITIXProperties.DecimalValues["abaReservierungStuecklisteElementMenge"]);
                else
                    dtoPos.Fill("abaReservierungStuecklisteElementMenge", (decimal)0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungStuecklisteAbbrechen"))
                    dtoPos.Fill("abaReservierungStuecklisteAbbrechen", pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteAbbrechen"]);
                else
                    dtoPos.Fill("abaReservierungStuecklisteAbbrechen", 0);
                // CancelAfterUpdate and Dirty default to 0 here. On the way back,
                // ContainerToBelegPosition also resets them to 0 when their fields are missing.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungCancelAfterUpdate"))
                    dtoPos.Fill("abaReservierungCancelAfterUpdate", pos.GARRITIXProperties.IntegerValues["abaReservierungCancelAfterUpdate"]);
                else
                    dtoPos.Fill("abaReservierungCancelAfterUpdate", 0);
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungDirty"))
                    dtoPos.Fill("abaReservierungDirty", pos.GARRITIXProperties.IntegerValues["abaReservierungDirty"]);
                else
                    dtoPos.Fill("abaReservierungDirty", 0);
                // Erfassungsart defaults to 4000, not 0. On the way back, the property is written
                // only when the field exists.
                if (pos.GARRITIXProperties.ExistParameter("abaReservierungErfassungsart"))
                    dtoPos.Fill("abaReservierungErfassungsart", pos.GARRITIXProperties.IntegerValues["abaReservierungErfassungsart"]);
                else
                    dtoPos.Fill("abaReservierungErfassungsart", 4000);

                // As with the other container methods, true is returned on success and failures
                // are rethrown.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Uebertragung der Stückliste in DataContainer-Liste
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="stueckliste"></param>
        /// <param name="dto"></param>
        /// <param name="loadCollection"></param>
        /// <param name="ebene"></param>
        /// <param name="key"></param>
        private static void BelegPositionStuecklisteToContainer(Mandant mandant, BelegStuecklisteCollection stueckliste, Renlarex.Core.Data.DataContainer dto, bool loadCollection, int ebene, string key)
        {
            try
            {
                // A null element collection ends the method without touching the container.
                if (stueckliste == null)
                    return;

                // The flag chooses which child set of the parent container to search:
                // "StuecklisteLoad" for the Load pass, "Stueckliste" otherwise.
                var dtoStuecklisten = loadCollection ? dto.GetChild<DataContainerSet>("StuecklisteLoad") : dto.GetChild<DataContainerSet>("Stueckliste");

                // When the chosen set is missing, the "Stuecklisten" child is used if present. In
                // that case both passes search the same set.
                if (dtoStuecklisten == null && dto.ContainsChild("Stuecklisten"))
                {
                    dtoStuecklisten = dto.GetChild<DataContainerSet>("Stuecklisten");
                }

                // Without any matching set, nothing is written for this level.
                if (dtoStuecklisten == null)
                    return;

                // Stücklistenelemente
                foreach (BelegStueckliste stck in stueckliste)
                {
                    // The container is found by the element's "$uuid" bag value; elements without
                    // a bag or a uuid yield null.
                    Renlarex.Core.Data.DataContainer dtoStueck = GetStuecklistenElementDataContainer(stck, dtoStuecklisten);
                    // An element without a container is skipped. Debug.Assert only fires in debug
                    // builds and only in the current-list pass; a missing container in the Load
                    // pass is silently accepted.
                    if (dtoStueck == null)
                    {
                        if (!loadCollection)
                        {
                            Debug.Assert(false, "DataContainer nicht gefunden");
                        }
                        continue;
                    }
                    // The level argument is passed unchanged; the element method raises it before
                    // descending.
                    BelegPositionStueckToContainer(mandant, stck, dtoStueck, loadCollection, ebene, key);
                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Uebertragung der Stückliste in DataContainer-Liste
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="stueck"></param>
        /// <param name="dtoStueck"></param>
        /// <param name="loadCollection"></param>
        /// <param name="ebene"></param>
        /// <param name="key"></param>
        private static void BelegPositionStueckToContainer(Mandant mandant, BelegStueckliste stueck, Renlarex.Core.Data.DataContainer dtoStueck, bool loadCollection, int ebene, string key)
        {
            try
            {
                // A variable element descends into its sub-elements with the level raised by one.
                // Example: an element directly under the position is level 1, its sub-elements
                // level 2.
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variabel)
                {
                    // A variable element with no sub-element collection writes nothing.
                    if (stueck.Stuecklisten != null)
                        BelegPositionStuecklisteToContainer(mandant, stueck.Stuecklisten, dtoStueck, loadCollection, ebene+1, key);
                }
                else
                {
                    // Leaf elements write the current list, the Load list and the info list, each
                    // replaced by an empty list when null. They do this whichever pass flag the
                    // caller used.
                    ReservierungenList res = ReservierungsFunctions.GetReservierungenAbf(stueck) ?? new ReservierungenList();
                    dtoStueck.SetChild("BelnetorReservierungen", ReservierungenToResevierungenDataContainer(mandant, res, key));

                    // The true argument reads the element's Load list into the
                    // BelnetorReservierungenLoad child.
                    res = ReservierungsFunctions.GetReservierungenAbf(stueck, true) ?? new ReservierungenList();
                    dtoStueck.SetChild("BelnetorReservierungenLoad", ReservierungenToResevierungenDataContainer(mandant, res, key));

                    // Infos
                    var resInfoList = ReservierungsFunctions.GetReservierungenInfoAbf(stueck) ?? new ReservierungenInfoList();
                    dtoStueck.SetChild("BelnetorReservierungenInfo", ReservierungenInfoToResevierungenInfoDataContainer(mandant, resInfoList, key));
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Lese DataContainer-Inhalt in Abf
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool ContainerToBeleg(IGarritixContext context)
        {
            try
            {
                // The context must be the container-to-document type, otherwise an
                // ArgumentException is raised.
                var ctx = context as GarritixContextBelegProxyContainerToBeleg ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                string attrName = "belnetorIstReservierung";

                if (ctx.DataContainer.ContainsField("BelnetorIstReservierung"))
                {
                    // The boolean is stored as a short, 1 for true and 0 for false, in the same
                    // property BelegToContainer reads.
                    Boolean isBelnetor = ctx.DataContainer.GetValue<Boolean>("BelnetorIstReservierung");
                    // The property is overwritten in both branches, so a container without the
                    // field resets the flag to 0.
                    ctx.Beleg.GarritixProperties.ShortValues[attrName] = ConversionHelper.ToInt16(isBelnetor);
                }
                else
                    ctx.Beleg.GarritixProperties.ShortValues[attrName] = Convert.ToInt16(0);


                // A missing key field clears the document key to an empty string instead of
                // keeping the old value.
                if (ctx.DataContainer.ContainsField("belnetorReservierungenErfassungsKey"))
                {
                    string erfassungsKey = ctx.DataContainer.GetValue<string>("belnetorReservierungenErfassungsKey");
                    ReservierungsFunctions.SetBelegErfassungsKey(ctx.Beleg, erfassungsKey);
                }
                else
                    ReservierungsFunctions.SetBelegErfassungsKey(ctx.Beleg, String.Empty);


                if (ctx.DataContainer.ContainsField("BelnetorReservierungenErfassungsParameter"))
                {
                    var erfassungsParameter = ctx.DataContainer.GetValue<string>("BelnetorReservierungenErfassungsParameter");
                    // A null or whitespace-only value is stored as "", matching the rule in
                    // BelegToContainer.
                    if (String.IsNullOrWhiteSpace(erfassungsParameter))
                        erfassungsParameter = "";
                    ReservierungsFunctions.SetBelegErfassungsParameter(ctx.Beleg, erfassungsParameter);
                }
                else
                    ReservierungsFunctions.SetBelegErfassungsParameter(ctx.Beleg, "");

                // As with the other container methods, true is returned on success and failures
                // are rethrown.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Lese DataContainer-Inhalt in AbfList
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool ContainerToBelegPosition(IGarritixContext context)
        {
            try
            {
                // The context must be the container-to-position type, otherwise an
                // ArgumentException is raised.
                var ctx = context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                Mandant mandant = ctx.Mandant;
                Beleg beleg = ctx.Beleg;
                BelegPosition pos = ctx.Position;
                Renlarex.Core.Data.DataContainer dtoPos = ctx.DataContainerPosition;

                // The key is read and set on the position before any lists are rebuilt.
                string key = dtoPos.GetValue<string>("abaReservierungErfassungsKey");
                ReservierungsFunctions.SetBelegPositionErfassungsKey(pos, key);


                // The converter returns null for an empty set. A missing child and an empty child
                // therefore both lead to an empty list, and the position's previous current list
                // is replaced in either case.
                ReservierungenList resList = null;
                if (dtoPos.ContainsChild("BelnetorReservierungen"))
                {
                    resList = ReservierungenDataContainerToReservierungen(mandant, dtoPos.GetChild<DataContainerSet>("BelnetorReservierungen"));
                }
                if (resList == null)
                    ReservierungsFunctions.SetReservierungenAbf(pos, new ReservierungenList(), false);
                else
                    ReservierungsFunctions.SetReservierungenAbf(pos, resList, false);


                // The variable is reset so a result from the current-list step cannot leak into
                // the Load step.
                resList = null;
                if (dtoPos.ContainsChild("BelnetorReservierungenLoad"))
                {
                    resList = ReservierungenDataContainerToReservierungen(mandant, dtoPos.GetChild<DataContainerSet>("BelnetorReservierungenLoad"));
                }
                if (resList == null)
                    ReservierungsFunctions.SetReservierungenAbf(pos, new ReservierungenList(), true);
                else
                    ReservierungsFunctions.SetReservierungenAbf(pos, resList, true);

                // Infos
                ReservierungenInfoList resInfoList = null;
                // Info lists are rebuilt the same way, but they are stored through
                // ReservierungInfoDataAbf.Set instead of ReservierungsFunctions.
                if (dtoPos.ContainsChild("BelnetorReservierungenInfo"))
                    resInfoList = ReservierungenInfoDataContainerToReservierungenInfo(mandant, dtoPos.GetChild<DataContainerSet>("BelnetorReservierungenInfo"));
                if (resInfoList == null)
                    resInfoList = new ReservierungenInfoList();
                // The info list is replaced even when the container had no info child; an empty
                // list is stored then.
                ReservierungInfoDataAbf.Set(mandant, pos, resInfoList);

                // Stückliste
                if (pos.Stuecklistentyp == Stuecklistentyp.Variabel)
                {
                    // The element containers are read twice, first into the current lists and then
                    // into the Load lists, mirroring BelegPositionToContainer.
                    if (pos.Stueckliste != null)
                    {
                        ContainerToBelegPositionStueckliste(mandant, pos.Stueckliste, dtoPos, false, 1);
                        ContainerToBelegPositionStueckliste(mandant, pos.Stueckliste, dtoPos, true, 1);
                    }
                }

                // Stückinfos
                resInfoList = null;
                // The element info list read here is stored as an object in ObjectValues, where
                // BelegPositionToContainer expects a ReservierungenInfoList.
                if (dtoPos.ContainsChild("BelnetorReservierungenInfoStueck"))
                    resInfoList = ReservierungenInfoDataContainerToReservierungenInfo(mandant, dtoPos.GetChild<DataContainerSet>("BelnetorReservierungenInfoStueck"));
                if (resInfoList == null)
                    resInfoList = new ReservierungenInfoList();
                // A missing child stores an empty list, so the property exists after every call.
                pos.GARRITIXProperties.ObjectValues["BelnetorReservierungenInfoStueck"] = resInfoList;

                // Hilsparameter
                if (dtoPos.ContainsField("abaReservierungBelegInfo"))
                    pos.GARRITIXProperties.StringValues["abaReservierungBelegInfo"] = dtoPos.GetValue<string>("abaReservierungBelegInfo");
                // Unlike the outgoing direction, most helper properties are written only when
                // their field is present; otherwise the existing property value stays on the
                // position.
                if (dtoPos.ContainsField("abaReservierungPosInfo"))
                    pos.GARRITIXProperties.StringValues["abaReservierungPosInfo"] = dtoPos.GetValue<string>("abaReservierungPosInfo");
                if (dtoPos.ContainsField("abaReservierungPosStueckInfo"))
                    pos.GARRITIXProperties.StringValues["abaReservierungPosStueckInfo"] = dtoPos.GetValue<string>("abaReservierungPosStueckInfo");
                // Integer fields are read with GetValue<int> and stored in IntegerValues, the
                // dictionary BelegPositionToContainer reads them from.
                if (dtoPos.ContainsField("abaReservierungChargenpflicht"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungChargenpflicht"] = dtoPos.GetValue<int>("abaReservierungChargenpflicht");
                // Decimal fields go back to DecimalValues with GetValue<decimal>.
                if (dtoPos.ContainsField("abaReservierungSumMengeReserviert"))
                    pos.GARRITIXProperties.DecimalValues["abaReservierungSumMengeReserviert"] = dtoPos.GetValue<decimal>("abaReservierungSumMengeReserviert");
                if (dtoPos.ContainsField("abaReservierungMengeVorPosOffen"))
                    pos.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"] = dtoPos.GetValue<decimal>("abaReservierungMengeVorPosOffen");
                if (dtoPos.ContainsField("abaReservierungHinweisMengeReserviert"))
                    pos.GARRITIXProperties.StringValues["abaReservierungHinweisMengeReserviert"] = dtoPos.GetValue<string>("abaReservierungHinweisMengeReserviert");
                if (dtoPos.ContainsField("abaReservierungHinweisStueckliste"))
                    pos.GARRITIXProperties.StringValues["abaReservierungHinweisStueckliste"] = dtoPos.GetValue<string>("abaReservierungHinweisStueckliste");
                if (dtoPos.ContainsField("abaReservierungCheckKundenAnalysen"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"] = dtoPos.GetValue<int>("abaReservierungCheckKundenAnalysen");
                if (dtoPos.ContainsField("abaReservierungShowReservierungenVorhanden"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungShowReservierungenVorhanden"] = dtoPos.GetValue<int>("abaReservierungShowReservierungenVorhanden");
                if (dtoPos.ContainsField("abaReservierungSaveAndSkipUserConfig"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungSaveAndSkipUserConfig"] = dtoPos.GetValue<int>("abaReservierungSaveAndSkipUserConfig");
                if (dtoPos.ContainsField("abaReservierungSortierung"))
                    pos.GARRITIXProperties.StringValues["abaReservierungSortierung"] = dtoPos.GetValue<string>("abaReservierungSortierung");
                if (dtoPos.ContainsField("abaReservierungStuecklisteElement"))
                    pos.GARRITIXProperties.StringValues["abaReservierungStuecklisteElement"] = dtoPos.GetValue<string>("abaReservierungStuecklisteElement");
                if (dtoPos.ContainsField("abaReservierungPosStuecklisteAufgeloest"))
                    pos.GARRITIXProperties.StringValues["abaReservierungPosStuecklisteAufgeloest"] = dtoPos.GetValue<string>("abaReservierungPosStuecklisteAufgeloest");
                if (dtoPos.ContainsField("abaReservierungStuecklisteElementeAnzahl"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeAnzahl"] = dtoPos.GetValue<int>("abaReservierungStuecklisteElementeAnzahl");
                if (dtoPos.ContainsField("abaReservierungStuecklisteElementeNummer"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteElementeNummer"] = dtoPos.GetValue<int>("abaReservierungStuecklisteElementeNummer");
                if (dtoPos.ContainsField("abaReservierungStuecklisteElementMenge"))
                    pos.GARRITIXProperties.DecimalValues["abaReservierungStuecklisteElementMenge"] = dtoPos.GetValue<decimal>("abaReservierungStuecklisteElementMenge");
                if (dtoPos.ContainsField("abaReservierungStuecklisteAbbrechen"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungStuecklisteAbbrechen"] = dtoPos.GetValue<int>("abaReservierungStuecklisteAbbrechen");
                // CancelAfterUpdate is one of two properties reset to 0 when the field is missing,
                // so a value from an earlier round trip does not persist.
                if (dtoPos.ContainsField("abaReservierungCancelAfterUpdate"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungCancelAfterUpdate"] = dtoPos.GetValue<int>("abaReservierungCancelAfterUpdate");
                else
                    pos.GARRITIXProperties.IntegerValues["abaReservierungCancelAfterUpdate"] = 0;
                // Dirty is also reset to 0 when the field is missing.
                if (dtoPos.ContainsField("abaReservierungDirty"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungDirty"] = dtoPos.GetValue<int>("abaReservierungDirty");
                else
                    pos.GARRITIXProperties.IntegerValues["abaReservierungDirty"] = 0;
                // Erfassungsart is written only when its field is present; when it is missing, the
                // existing value is kept.
                if (dtoPos.ContainsField("abaReservierungErfassungsart"))
                    pos.GARRITIXProperties.IntegerValues["abaReservierungErfassungsart"] = dtoPos.GetValue<int>("abaReservierungErfassungsart");

                // As with the other container methods, true is returned on success and failures
                // are rethrown.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Befüllen der DataContainerDaten mit den Stücklisten-Daten
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="stueckliste"></param>
        /// <param name="dto"></param>
        /// <param name="loadCollection"></param>
        /// <param name="ebene"></param>
        private static void ContainerToBelegPositionStueckliste(Mandant mandant, BelegStuecklisteCollection stueckliste, Renlarex.Core.Data.DataContainer dto, bool loadCollection, int ebene)
        {
            try
            {
                // The child set is chosen by the flag before the null check on the element
                // collection.
                var dtoStuecklisten = loadCollection ? dto.GetChild<DataContainerSet>("StuecklisteLoad") : dto.GetChild<DataContainerSet>("Stueckliste");

                if (stueckliste == null)
                    return;
                
                // As in the outgoing direction, "Stuecklisten" is used when the chosen child is
                // missing.
                if (dtoStuecklisten == null && dto.ContainsChild("Stuecklisten"))
                {
                    dtoStuecklisten = dto.GetChild<DataContainerSet>("Stuecklisten");
                }

                if (dtoStuecklisten == null)
                    return;

                // Stücklistenelemente
                foreach (BelegStueckliste stck in stueckliste)
                {
                    // The element's "$uuid" bag value is matched against the non-deleted
                    // containers in the set.
                    Renlarex.Core.Data.DataContainer dtoStueck = GetStuecklistenElementDataContainer(stck, dtoStuecklisten);
                    if (dtoStueck == null)
                    {
                        if (!loadCollection)
                        {
                            // The message names the parent position number and the article number
                            // so that the unmatched element can be found.
                            string debug = "Pos. " + stck.Parent.Positionsnummer + ": DataContainer für StücklistenElement '" + stck.Artikelnummer + "' nicht gefunden";

                            // In the current-list pass the miss is logged as critical and then
                            // asserted in debug builds; the element is skipped in either pass.
                            TraceLog.Logger.Critical(debug);

                            Debug.Assert(false, debug);
                        }
                        continue;
                    }
                    // The level counter is passed on to the element method, which increments it on
                    // descent.
                    ContainerToBelegPositionStueck(mandant, stck, dtoStueck, loadCollection, ebene);
                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Befüllen einzelnen DataContainerStuecklistenDaten
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="stueck"></param>
        /// <param name="dtoStueck"></param>
        /// <param name="loadCollection"></param>
        /// <param name="ebene"></param>
        private static void ContainerToBelegPositionStueck(Mandant mandant, BelegStueckliste stueck, Renlarex.Core.Data.DataContainer dtoStueck, bool loadCollection, int ebene)
        {
            try
            {
                // Variable elements descend into their sub-elements; only leaf elements receive
                // lists.
                if (stueck.Stuecklistentyp == Stuecklistentyp.Variabel)
                {
                    if (stueck.Stuecklisten != null)
                        ContainerToBelegPositionStueckliste(mandant, stueck.Stuecklisten, dtoStueck, loadCollection, ebene+1);
                }
                else
                {
                    ReservierungenList resList = null;
                    if (dtoStueck.ContainsChild("BelnetorReservierungen"))
                    {
                        resList = ReservierungenDataContainerToReservierungen(mandant, dtoStueck.GetChild<DataContainerSet>("BelnetorReservierungen"));
                    }
                    // A missing or empty BelnetorReservierungen child clears the element's current
                    // list to an empty list.
                    if (resList == null)
                        ReservierungsFunctions.SetReservierungenAbf(stueck, new ReservierungenList(), false);
                    else
                        ReservierungsFunctions.SetReservierungenAbf(stueck, resList, false);

                    resList = null;
                    if (dtoStueck.ContainsChild("BelnetorReservierungenLoad"))
                    {
                        resList = ReservierungenDataContainerToReservierungen(mandant, dtoStueck.GetChild<DataContainerSet>("BelnetorReservierungenLoad"));
                    }
                    // The Load list of the element is replaced the same way from the
                    // BelnetorReservierungenLoad child.
                    if (resList == null)
                        ReservierungsFunctions.SetReservierungenAbf(stueck, new ReservierungenList(), true);
                    else
                        ReservierungsFunctions.SetReservierungenAbf(stueck, resList, true);

                    // Infos
                    ReservierungenInfoList resInfoList = null;
                    if (dtoStueck.ContainsChild("BelnetorReservierungenInfo"))
                        resInfoList = ReservierungenInfoDataContainerToReservierungenInfo(mandant, dtoStueck.GetChild<DataContainerSet>("BelnetorReservierungenInfo"));
                    if (resInfoList == null)
                        resInfoList = new ReservierungenInfoList();
                    // Element info is stored through ReservierungInfoDataAbf.Set; a missing or
                    // empty child stores an empty list.
                    ReservierungInfoDataAbf.Set(mandant, stueck, resInfoList);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Suche den DataContainer zum Stücklistenelement über die $uuid
        /// </summary>
        /// <param name="stck"></param>
        /// <param name="dtoStuecklisten"></param>
        /// <returns></returns>
        private static Renlarex.Core.Data.DataContainer GetStuecklistenElementDataContainer(BelegStueckliste stck, DataContainerSet dtoStuecklisten)
        {
            // Without a bag or a "$uuid" entry there is nothing to match, so null is returned
            // before the set is scanned.
            if (stck.Bag == null) return null;
            if (!stck.Bag.ExistParameter("$uuid")) return null;

            // The set is scanned in order and the first non-deleted container with an equal
            // UuidValue wins.
            foreach (object obj in dtoStuecklisten)
            {
                Renlarex.Core.Data.DataContainer dto = obj as Renlarex.Core.Data.DataContainer;

                // Entries that are not DataContainer instances are skipped.
                if (dto == null) { continue; }

                // Containers in the Deleted state are never matched, so an element whose container
                // was deleted on the client side counts as not found.
                if (dto.State == Renlarex.Core.Data.DataContainerState.Deleted) { continue; }

                // The comparison is an ordinal string equality, so case or whitespace differences
                // prevent a match.
                if (stck.Bag.StringValues["$uuid"] == dto.UuidValue)
                {
                    return dto;
                }
            }
            // Null is returned when nothing matches, and callers skip the element.
            return null;
        }

        #endregion


        #region RealTime GARRITIX Fertigungsbelege

        /// <summary>
        /// ServiceCalls abfangen
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns></returns>
        internal static void HandleFaBelegServiceCall(IGarritixContext context)
        {
            // Like the sales dispatcher, this direct cast sits outside the try, so a context of
            // the wrong type throws InvalidCastException to the caller.
            var ctx = (GarritixContextFertigungsbelegHandlerDataServiceCall)context;

            try
            {
                // The name selects one action per call; unknown names reach the default branch and
                // are logged as a warning.
                switch (ctx.ServiceCall)
                {
                    case "abaReservierungenDummyRoundTrip":

                        var beleg = ctx.FaBeleg;
                        // The selected position is looked up through the production helper, and
                        // the case then ends.
                        var controlOpPos = ErfassungsHelperPps.GetSelectedBelegPosition(beleg);
                        break;

                    case "abaReservierungenFertigungsbelegProxyAfterLoad":
                        // The capture key is prepared before the after-load logic runs on the
                        // production document.
                        FaBelegServiceCalls.PrepareReservierungenErfassungsKey(ctx.Mandant, ctx.FaBeleg);
                        FaBelegServiceCalls.FertigungsbelegProxyAfterLoad(ctx.Mandant, ctx.FaBeleg);
                        break;

                    case "abaReservierungenPrepareBeforeErfassung":
                        // The parameter object is built first because the info and position
                        // preparation steps take it as input; no capture mode is read here, unlike
                        // the sales case.
                        var reservierungErfassungsParameter = FaBelegServiceCalls.PrepareReservierungenErfassungsParameter(ctx.Mandant, ctx.FaBeleg);
                        // Key preparation follows the parameter step, as in the sales dispatcher.
                        FaBelegServiceCalls.PrepareReservierungenErfassungsKey(ctx.Mandant, ctx.FaBeleg);
                        // The production info lists are built with the parameter object.
                        FaBelegServiceCalls.PrepareReservierungenInfoPps(ctx.Mandant, ctx.FaBeleg, reservierungErfassungsParameter);
                        // Position preparation runs last.
                        FaBelegServiceCalls.PreparePpsPosition(ctx.Mandant, ctx.FaBeleg, reservierungErfassungsParameter);
                        break;

                    case "abaReservierungenPrepareAfterErfassung":
                        // After capture, the captured reservations for the production document are
                        // applied.
                        FaBelegServiceCalls.ExecuteReservierungenPps(ctx.Mandant, ctx.FaBeleg);
                        break;

                    case "abaReservierungenAfterBelegVerwerfen":
                        // When the production document is discarded, its reservation data is
                        // handled by AfterBelegVerwerfen.
                        FaBelegServiceCalls.AfterBelegVerwerfen(ctx.Mandant, ctx.FaBeleg);
                        break;

                    case "abaReservierungenVerursacherAktualisieren":
                        // The causer entries of the production document's info lists are
                        // refreshed.
                        FaBelegServiceCalls.ReservierungenInfoVerursacherAktualisieren(ctx.Mandant, ctx.FaBeleg);
                        break;

                    default:
                        // The unsupported name is logged as a warning; no error is appended to the
                        // context.
                        TraceLog.Logger.Warning("Der GarritixContextFertigungsbelegHandlerDataServiceCall '" + ctx.ServiceCall + "' ist nicht unterstützt.");
                        break;
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and then recorded on the context instead of rethrown.
                TraceLog.LogException(ex);
                // Callers see the failure only through ctx.Errors, under code 25020 with the
                // exception message.
                ctx.Errors.AppendError(25020, ex.Message);
            }
        }


        /// <summary>
        /// Ziehe Abf-Liste auf die FA-Belegebene in die DataContainer-Liste
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool FaBelegToContainer(IGarritixContext context)
        {
            try
            {
                // The context must be the production-document-to-container type, otherwise an
                // ArgumentException is raised.
                var ctx = context as GarritixContextFertigungsbelegProxyFaBelegToContainer ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                string key = "belnetorIstReservierung";

                // ctx.Beleg.GarritixProperties wird NICHT auf die Webapp gesendet !!!!
                if (ctx.FaBeleg.GarritixProperties.ExistParameter(key))
                {
                    // Same flag handling as for sales documents; the production order's
                    // GarritixProperties are also not sent to the web app.
                    ctx.DataContainer.Fill("BelnetorIstReservierung", ctx.FaBeleg.GarritixProperties.ShortValues[key].ToBoolean());
                }
                else
                    ctx.DataContainer.Fill("BelnetorIstReservierung", Convert.ToBoolean(0));


                var erfassungsKey = ReservierungsFunctions.GetFaBelegErfassungsKey(ctx.FaBeleg);
                // Production orders use the field name abaReservierungErfassungsKey at document
                // level, not belnetorReservierungenErfassungsKey as sales documents do.
                ctx.DataContainer.Fill("abaReservierungErfassungsKey", erfassungsKey);

                // After the document-level fields, the material positions are written into the
                // FaPositionen child containers.
                FaBelegPositionenToContainer(ctx.Mandant, ctx.FaBeleg.Positionen, ctx.DataContainer);

                // As with the other container methods, true is returned on success and failures
                // are rethrown.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Lese DataContainer-Inhalt in Abf
        /// </summary>
        /// <param name="context">IGarritixContext</param>
        /// <returns>Erfolgreich?</returns>
        internal static bool ContainerToFaBeleg(IGarritixContext context)
        {
            try
            {
                // The context must be the container-to-production-document type, otherwise an
                // ArgumentException is raised.
                var ctx = context as GarritixContextFertigungsbelegProxyContainerToFaBeleg ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                string attrName = "belnetorIstReservierung";

                // Unlike the sales-document version, a missing flag field leaves the existing
                // property value unchanged.
                if (ctx.DataContainer.ContainsField("BelnetorIstReservierung"))
                {
                    Boolean isBelnetor = ctx.DataContainer.GetValue<Boolean>("BelnetorIstReservierung");
                    ctx.FaBeleg.GarritixProperties.ShortValues[attrName] = ConversionHelper.ToInt16(isBelnetor);
                }


                // A missing key field clears the production document key to an empty string.
                if (ctx.DataContainer.ContainsField("abaReservierungErfassungsKey"))
                {
                    string erfassungsKey = ctx.DataContainer.GetValue<string>("abaReservierungErfassungsKey");
                    ReservierungsFunctions.SetFaBelegErfassungsKey(ctx.FaBeleg, erfassungsKey);
                }
                else
                    ReservierungsFunctions.SetFaBelegErfassungsKey(ctx.FaBeleg, String.Empty);

                // The positions are read back after the document-level fields, using the same
                // FaPositionen child.
                ContainerToFaBelegPositionen(ctx.Mandant, ctx.FaBeleg, ctx.FaBeleg.Positionen, ctx.DataContainer);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// DataContainer mit FA-Positionen befüllen
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="positionen"></param>
        /// <param name="belegDataContainer"></param>
        private static void FaBelegPositionenToContainer(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPositionCollection positionen, Renlarex.Core.Data.DataContainer belegDataContainer)
        {
            try
            {
                // A null or empty position collection ends the method before the container is
                // touched.
                if (positionen == null || positionen.Count == 0)
                    return;

                // The position containers are expected in the FaPositionen child of the document
                // container.
                var dtoPositionen = belegDataContainer.GetChild<DataContainerSet>("FaPositionen");

                // A missing or empty container set also ends the method, so positions without
                // containers get no fields.
                if (dtoPositionen == null || dtoPositionen.Count == 0)
                    return;

                foreach (var position in positionen)
                {
                    // Only ArtikelMaterial positions are written; all other position types are
                    // skipped.
                    if (position.PositionType != Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition.ArtikelMaterial)
                        continue;

                    // Positions are matched by "$uuid". Positions without a bag, without a uuid,
                    // or with only deleted containers are skipped without logging.
                    Renlarex.Core.Data.DataContainer dtoPosition = GetFaPositionDataContainer(position, dtoPositionen);
                    if (dtoPosition == null)
                    {
                        continue;
                    }

                    FaBelegPositionToContainer(mandant, position, dtoPosition);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// DataContainer mit FA-Positionen befüllen
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="position"></param>
        /// <param name="dtoPosition"></param>
        private static void FaBelegPositionToContainer(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition position, Renlarex.Core.Data.DataContainer dtoPosition)
        {
            try
            {
                // The type check is repeated here, so the method writes nothing when it is called
                // for a position of another type.
                if (position.PositionType != Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition.ArtikelMaterial)
                    return;

                // The position key is written to the container and passed to the converters, where
                // it becomes part of the info containers' KeyValue.
                string key = ReservierungsFunctions.GetFaBelegPositionErfassungsKey(position);

                dtoPosition.Fill("abaReservierungErfassungsKey", key);

                ReservierungenList res;
                // Production positions use the Pps accessors. A null list is replaced by an empty
                // one, so the child is always present.
                res = ReservierungsFunctions.GetReservierungenPps(position) ?? new ReservierungenList();
                dtoPosition.SetChild("BelnetorReservierungen", ReservierungenToResevierungenDataContainer(mandant, res, key));

                ReservierungenList resLoad;
                // The true argument reads the Load list of the production position.
                resLoad = ReservierungsFunctions.GetReservierungenPps(position, true) ?? new ReservierungenList();
                dtoPosition.SetChild("BelnetorReservierungenLoad", ReservierungenToResevierungenDataContainer(mandant, resLoad, key));

                // Infos
                ReservierungenInfoList resInfoList;
                // A null info list becomes empty before conversion.
                resInfoList = ReservierungsFunctions.GetReservierungenInfoPps(position) ?? new ReservierungenInfoList();
                dtoPosition.SetChild("BelnetorReservierungenInfo", ReservierungenInfoToResevierungenInfoDataContainer(mandant, resInfoList, key));

                // Hilsparameter
                if (position.GARRITIXProperties.ExistParameter("abaReservierungBelegInfo"))
                    dtoPosition.Fill("abaReservierungBelegInfo", position.GARRITIXProperties.StringValues["abaReservierungBelegInfo"]);
                // Unlike the sales-position variant, most helper fields here are written only when
                // the property exists, so the container may lack them.
                if (position.GARRITIXProperties.ExistParameter("abaReservierungPosInfo"))
                    dtoPosition.Fill("abaReservierungPosInfo", position.GARRITIXProperties.StringValues["abaReservierungPosInfo"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungHinweisMengeReserviert"))
                    dtoPosition.Fill("abaReservierungHinweisMengeReserviert", position.GARRITIXProperties.StringValues["abaReservierungHinweisMengeReserviert"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungSumMengeReserviert"))
                    dtoPosition.Fill("abaReservierungSumMengeReserviert", position.GARRITIXProperties.DecimalValues["abaReservierungSumMengeReserviert"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungMengeVorPosOffen"))
                    dtoPosition.Fill("abaReservierungMengeVorPosOffen", position.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungCheckKundenAnalysen"))
                    dtoPosition.Fill("abaReservierungCheckKundenAnalysen", position.GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungShowReservierungenVorhanden"))
                    dtoPosition.Fill("abaReservierungShowReservierungenVorhanden", position.GARRITIXProperties.IntegerValues["abaReservierungShowReservierungenVorhanden"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungSaveAndSkipUserConfig"))
                    dtoPosition.Fill("abaReservierungSaveAndSkipUserConfig", position.GARRITIXProperties.IntegerValues["abaReservierungSaveAndSkipUserConfig"]);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungSortierung"))
                    dtoPosition.Fill("abaReservierungSortierung", position.GARRITIXProperties.StringValues["abaReservierungSortierung"]);
                // CancelAfterUpdate and Dirty are the only helper fields that get a default of 0
                // when the property is missing.
                if (position.GARRITIXProperties.ExistParameter("abaReservierungCancelAfterUpdate"))
                    dtoPosition.Fill("abaReservierungCancelAfterUpdate", position.GARRITIXProperties.IntegerValues["abaReservierungCancelAfterUpdate"]);
                else
                    dtoPosition.Fill("abaReservierungCancelAfterUpdate", 0);
                if (position.GARRITIXProperties.ExistParameter("abaReservierungDirty"))
                    dtoPosition.Fill("abaReservierungDirty", position.GARRITIXProperties.IntegerValues["abaReservierungDirty"]);
                else
                    dtoPosition.Fill("abaReservierungDirty", 0);
                // Erfassungsart is written only when present; there is no 4000 default here,
                // unlike the sales-position variant.
                if (position.GARRITIXProperties.ExistParameter("abaReservierungErfassungsart"))
                    dtoPosition.Fill("abaReservierungErfassungsart", position.GARRITIXProperties.IntegerValues["abaReservierungErfassungsart"]);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Befülle die AbfListen aus dem DataContainer
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        /// <param name="positionen"></param>
        /// <param name="belegDataContainer"></param>
        private static void ContainerToFaBelegPositionen(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPositionCollection positionen, Renlarex.Core.Data.DataContainer belegDataContainer)
        {
            try
            {
                // An empty or null position collection ends the method, and so do a missing or
                // empty FaPositionen set below.
                if (positionen == null || positionen.Count == 0)
                    return;

                var dtoPositionen = belegDataContainer.GetChild<DataContainerSet>("FaPositionen");

                if (dtoPositionen == null || dtoPositionen.Count == 0)
                    return;


                foreach (var position in positionen)
                {
                    // Only ArtikelMaterial positions are read back, mirroring the outgoing
                    // direction.
                    if (position.PositionType != Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition.ArtikelMaterial)
                        continue;

                    // An unmatched position keeps all its current lists and properties, because
                    // the loop continues before any write.
                    Renlarex.Core.Data.DataContainer dtoPosition = GetFaPositionDataContainer(position, dtoPositionen);
                    if (dtoPosition == null)
                    {
                        continue;
                    }

                    // The document is passed along because the Pps info store takes it as a
                    // parameter.
                    ContainerToFaBelegPosition(mandant, beleg, position, dtoPosition);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Befülle die AbfListen aus dem DataContainer
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="beleg"></param>
        /// <param name="position"></param>
        /// <param name="dtoPosition"></param>
        private static void ContainerToFaBelegPosition(Mandant mandant, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition position, Renlarex.Core.Data.DataContainer dtoPosition)
        {
            try
            {
                // A missing key field clears the position key to an empty string.
                if (dtoPosition.ContainsField("abaReservierungErfassungsKey"))
                {
                    string key = dtoPosition.GetValue<string>("abaReservierungErfassungsKey");
                    ReservierungsFunctions.SetFaBelegPositionErfassungsKey(position, key);
                }
                else
                    ReservierungsFunctions.SetFaBelegPositionErfassungsKey(position, String.Empty);

                // A missing or empty BelnetorReservierungen child replaces the current list with
                // an empty list.
                ReservierungenList resList = null;
                if (dtoPosition.ContainsChild("BelnetorReservierungen"))
                {
                    resList = ReservierungenDataContainerToReservierungen(mandant, dtoPosition.GetChild<DataContainerSet>("BelnetorReservierungen"));
                }
                if (resList == null)
                    ReservierungsFunctions.SetReservierungenPps(position, new ReservierungenList(), false);
                else
                    ReservierungsFunctions.SetReservierungenPps(position, resList, false);

                // The Load list uses its own variable; a missing or empty child clears it the same
                // way.
                ReservierungenList resLoadList = null;
                if (dtoPosition.ContainsChild("BelnetorReservierungenLoad"))
                {
                    resLoadList = ReservierungenDataContainerToReservierungen(mandant, dtoPosition.GetChild<DataContainerSet>("BelnetorReservierungenLoad"));
                }
                if (resLoadList == null)
                    ReservierungsFunctions.SetReservierungenPps(position, new ReservierungenList(), true);
                else
                    ReservierungsFunctions.SetReservierungenPps(position, resLoadList, true);

                // Infos
                var resInfoList = new ReservierungenInfoList();
                if (dtoPosition.ContainsChild("BelnetorReservierungenInfo"))
                    resInfoList = ReservierungenInfoDataContainerToReservierungenInfo(mandant, dtoPosition.GetChild<DataContainerSet>("BelnetorReservierungenInfo"));
                if (resInfoList == null)
                    resInfoList = new ReservierungenInfoList();
                // The Pps info store receives the document and the position, unlike the Abf store
                // used for sales positions.
                ReservierungInfoDataPps.Set(mandant, beleg, position, resInfoList);

                // Hilsparameter
                if (dtoPosition.ContainsField("abaReservierungBelegInfo"))
                    position.GARRITIXProperties.StringValues["abaReservierungBelegInfo"] = dtoPosition.GetValue<string>("abaReservierungBelegInfo");
                // These helper properties are written only when their field exists; otherwise the
                // position keeps its value.
                if (dtoPosition.ContainsField("abaReservierungPosInfo"))
                    position.GARRITIXProperties.StringValues["abaReservierungPosInfo"] = dtoPosition.GetValue<string>("abaReservierungPosInfo");
                if (dtoPosition.ContainsField("abaReservierungSumMengeReserviert"))
                    position.GARRITIXProperties.DecimalValues["abaReservierungSumMengeReserviert"] = dtoPosition.GetValue<decimal>("abaReservierungSumMengeReserviert");
                if (dtoPosition.ContainsField("abaReservierungMengeVorPosOffen"))
                    position.GARRITIXProperties.DecimalValues["abaReservierungMengeVorPosOffen"] = dtoPosition.GetValue<decimal>("abaReservierungMengeVorPosOffen");
                if (dtoPosition.ContainsField("abaReservierungHinweisMengeReserviert"))
                    position.GARRITIXProperties.StringValues["abaReservierungHinweisMengeReserviert"] = dtoPosition.GetValue<string>("abaReservierungHinweisMengeReserviert");
                // CheckKundenAnalysen is reset to 0 when missing here, which the sales-position
                // reader does not do.
                if (dtoPosition.ContainsField("abaReservierungCheckKundenAnalysen"))
                    position.GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"] = dtoPosition.GetValue<int>("abaReservierungCheckKundenAnalysen");
                else
                    position.GARRITIXProperties.IntegerValues["abaReservierungCheckKundenAnalysen"] = 0;
                if (dtoPosition.ContainsField("abaReservierungShowReservierungenVorhanden"))
                    position.GARRITIXProperties.IntegerValues["abaReservierungShowReservierungenVorhanden"] = dtoPosition.GetValue<int>("abaReservierungShowReservierungenVorhanden");
                if (dtoPosition.ContainsField("abaReservierungSaveAndSkipUserConfig"))
                    position.GARRITIXProperties.IntegerValues["abaReservierungSaveAndSkipUserConfig"] = dtoPosition.GetValue<int>("abaReservierungSaveAndSkipUserConfig");
                // Sortierung is reset to an empty string when missing.
                if (dtoPosition.ContainsField("abaReservierungSortierung"))
                    position.GARRITIXProperties.StringValues["abaReservierungSortierung"] = dtoPosition.GetValue<string>("abaReservierungSortierung");
                else
                    position.GARRITIXProperties.StringValues["abaReservierungSortierung"] = String.Empty;
                // CancelAfterUpdate and Dirty are reset to 0 when missing, as in the
                // sales-position reader.
                if (dtoPosition.ContainsField("abaReservierungCancelAfterUpdate"))
                    position.GARRITIXProperties.IntegerValues["abaReservierungCancelAfterUpdate"] = dtoPosition.GetValue<int>("abaReservierungCancelAfterUpdate");
                else
                    position.GARRITIXProperties.IntegerValues["abaReservierungCancelAfterUpdate"] = 0;
                if (dtoPosition.ContainsField("abaReservierungDirty"))
                    position.GARRITIXProperties.IntegerValues["abaReservierungDirty"] = dtoPosition.GetValue<int>("abaReservierungDirty");
                else
                    position.GARRITIXProperties.IntegerValues["abaReservierungDirty"] = 0;
                // Erfassungsart keeps its existing value when the field is missing.
                if (dtoPosition.ContainsField("abaReservierungErfassungsart"))
                    position.GARRITIXProperties.IntegerValues["abaReservierungErfassungsart"] = dtoPosition.GetValue<int>("abaReservierungErfassungsart");
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion


        #region Interne Funktionen

        /// <summary>
        /// Suche den FA-DataContainer zur Position über die $uuid
        /// </summary>
        /// <param name="position"></param>
        /// <param name="dtoPositionen"></param>
        /// <returns></returns>
        private static Renlarex.Core.Data.DataContainer GetFaPositionDataContainer(Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition position, DataContainerSet dtoPositionen)
        {
            // This works like the element lookup: without a bag or a "$uuid" entry, null is
            // returned at once.
            if (position.Bag == null) return null;
            if (!position.Bag.ExistParameter("$uuid")) return null;

            foreach (object obj in dtoPositionen)
            {
                Renlarex.Core.Data.DataContainer dto = obj as Renlarex.Core.Data.DataContainer;

                if (dto == null) { continue; }

                // Deleted containers are skipped, and the first non-deleted container with an
                // equal UuidValue is returned.
                if (dto.State == Renlarex.Core.Data.DataContainerState.Deleted) { continue; }

                if (position.Bag.StringValues["$uuid"] == dto.UuidValue)
                {
                    return dto;
                }
            }
            return null;
        }


        #region Reservierung, Reservierung-Info DataContainer


        /// <summary>
        /// Reservierungen in DataContainerSet umwandeln
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="reservierungen"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        private static DataContainerSet ReservierungenToResevierungenDataContainer(Mandant mandant, ReservierungenList reservierungen, string key)
        {
            try
            {
                // A new set is built on every call, so each container receives fresh child
                // objects.
                var dtoSet = new DataContainerSet();

                // A null list yields an empty set instead of null.
                if (reservierungen == null)
                    return dtoSet;

                foreach (var res in reservierungen)
                {

                    Renlarex.Core.Data.DataContainer dto = new Renlarex.Core.Data.DataContainer();
                    dto.Fill("ReservierungsID", res.ReservierungsId);
                    // A null Type becomes default(DispositionsTyp) before it is mapped to its
                    // container number; DispositionsTypValueToDispositionsTyp maps it back.
                    dto.Fill("Type", DispositionsTypToValue(res.Type.GetValueOrDefault()));
                    dto.Fill("BelId", res.BelId);
                    dto.Fill("BelPosId", res.BelPosId);
                    dto.Fill("BelPosStId", res.BelPosStId);
                    dto.Fill("PlatzID", res.PlatzID);
                    dto.Fill("VorPosId", res.VorPosId);
                    dto.Fill("Artikelnummer", res.Artikelnummer);
                    dto.Fill("AuspraegungId", res.AuspraegungId);
                    dto.Fill("MengeLager", res.MengeLager);
                    dto.Fill("MengeBasis", res.MengeBasis);
                    // A null effect becomes the enum default and is then mapped to its container
                    // number through ReservierungWirkungToValue.
                    dto.Fill("ReservierungWirkung", ReservierungWirkungToValue(res.ReservierungWirkung.GetValueOrDefault()));
                    dto.Fill("Ablaufdatum", res.Ablaufdatum);
                    dto.Fill("Charge", res.Charge);
                    // A null Versandeinheit becomes its type's default value and is written as
                    // text. The reader parses it back with Conversion.ToInt64.
                    dto.Fill("Versandeinheit", res.Versandeinheit.GetValueOrDefault().ToString());
                    // Belegjahr is converted to Int32 here, and the reader narrows it back with
                    // ToInt16.
                    dto.Fill("Belegjahr", ConversionHelper.ToInt32(res.Belegjahr));
                    dto.Fill("StId", res.StId);
                    dto.Fill("IstGeloescht", res.IstGeloescht);
                    dto.Fill("IstTemporaer", res.IstTemporaer);
                    dto.Fill("ErfassungsKey", res.ErfassungsKey);
                    // MdeBelId is written as text, matching the Conversion.ToInt64 parse in the
                    // reader.
                    dto.Fill("MdeBelId", ConversionHelper.ToString(res.MdeBelId.ToString()));
                    dto.Fill("MdeBelPosId", res.MdeBelPosId);
                    dto.Fill("ErstelltDatum", res.ErstelltDatum);
                    dto.Fill("StatusDatum", res.StatusDatum);
                    dto.Fill("StatusBenutzer", res.StatusBenutzer);
                    dto.Fill("Liefertermin", res.Liefertermin);


                    // Each user-defined field is written under its table name, an underscore and
                    // its field name. Example: table T and field F give the container field T_F,
                    // and the reader rebuilds exactly that name.
                    if (res.UserDefinedFields.Any())
                    {
                        foreach (UserDefinedField udf in res.UserDefinedFields)
                        {
                            dto.Fill(res.UserDefinedFieldsTableName + "_" + udf.Field, udf.Value);
                        }
                    }


                    // KeyValue is the Base64 text of the reservation ID, so entries with the same
                    // ID get the same key.
                    dto.KeyValue = res.ReservierungsId.ToString().Base64Encode();
                    // A new GUID is generated on every conversion, so the UuidValue of an entry
                    // differs between round trips.
                    dto.UuidValue = Guid.NewGuid().ToString();

                    // Whether a duplicate is skipped depends on how DataContainerSet compares
                    // containers.
                    if (!dtoSet.Contains(dto))
                        dtoSet.Add(dto);
                }

                return dtoSet;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ReservierungenInfo in DataContainerSet umwandeln
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="reservierungenInfo"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        private static DataContainerSet ReservierungenInfoToResevierungenInfoDataContainer(Mandant mandant, ReservierungenInfoList reservierungenInfo, string key)
        {
            try
            {
                var dtoSet = new DataContainerSet();

                if (reservierungenInfo == null)
                    return dtoSet;

                foreach (var resInfo in reservierungenInfo)
                {
                    // Only infos with a blank Kurzbezeichnung and a nonzero PlatzID are looked up.
                    // The lookup writes the result into the source info object itself, so the
                    // caller's list is changed as a side effect.
                    if (String.IsNullOrWhiteSpace(resInfo.Kurzbezeichnung) && resInfo.PlatzID != 0)
                    {
                        // The storage place is read by PlatzID and client ID; when no item is
                        // found, Kurzbezeichnung becomes an empty string.
                        Renlarex.OfficeLine.Data.Entities.Main.LagerplaetzeItem platzItem = mandant.MainDevice.Entities.Lagerplaetze.GetItem(resInfo.PlatzID, mandant.Id);
                        if (platzItem != null)
                            resInfo.Kurzbezeichnung = platzItem.KurzbezeichnungValue;
                        else
                            resInfo.Kurzbezeichnung = String.Empty;
                    }

                    Renlarex.Core.Data.DataContainer dto = new Renlarex.Core.Data.DataContainer();
                    dto.Fill("ReservierungsId", resInfo.ReservierungsId);
                    dto.Fill("PosType", resInfo.PosType);
                    dto.Fill("Artikelnummer", resInfo.Artikelnummer);
                    dto.Fill("AuspraegungId", resInfo.AuspraegungId);
                    dto.Fill("Charge", resInfo.Charge);
                    dto.Fill("ChargeStatus", resInfo.ChargeStatus);
                    dto.Fill("Verfallsdatum", resInfo.Verfallsdatum);
                    dto.Fill("Bestand", resInfo.Bestand);
                    dto.Fill("ReservableBestand", resInfo.ReservableBestand);
                    dto.Fill("Reserved", resInfo.Reserved);
                    dto.Fill("ReservationUsed", resInfo.ReservationUsed);
                    dto.Fill("VorPosReserved", resInfo.VorPosReserved);
                    dto.Fill("VorPosReservationUsed", resInfo.VorPosReservationUsed);
                    dto.Fill("VorPosMengeOffen", resInfo.VorPosMengeOffen);
                    dto.Fill("Reserve", resInfo.Reserve);
                    dto.Fill("Expires", resInfo.Expires);
                    dto.Fill("PlatzID", resInfo.PlatzID);
                    dto.Fill("Kurzbezeichnung", resInfo.Kurzbezeichnung);
                    dto.Fill("LagerMengeneinheit", resInfo.LagerMengeneinheit);
                    dto.Fill("LagerplaetzeBezeichnung", resInfo.LagerplaetzeBezeichnung);
                    dto.Fill("ChargeProduced", resInfo.ChargeProduced);
                    dto.Fill("Color", resInfo.Color);
                    dto.Fill("ColorNumber", ConversionHelper.ToInt32(resInfo.ColorNumber));
                    dto.Fill("SollEndTermin", resInfo.SollEndTermin);
                    dto.Fill("ErfassungsKey", resInfo.ErfassungsKey);
                    dto.Fill("IstTemporaer", resInfo.IstTemporaer);
                    // IstDirty is written as -1 for true and 0 for false; the reader treats only
                    // -1 as dirty.
                    dto.Fill("abaReservierungDirty", resInfo.IstDirty ? -1 : 0);
                    dto.Fill("BestandNichtFreigegeben", resInfo.BestandNichtFreigegeben);
                    dto.Fill("MengeNks", resInfo.MengeNks);
                    // The number of causers is written as a plain field. The reader rebuilds the
                    // causer list from the Verursacher child, not from this number.
                    dto.Fill("AnzahlVerursacher", resInfo.Verursacher.Count);
                    dto.Fill("Versandeinheit", resInfo.Versandeinheit.ToString());
                    dto.Fill("Belegjahr", resInfo.Belegjahr);
                    dto.Fill("StId", resInfo.StId);
                    dto.Fill("MdeBelId", resInfo.MdeBelId.ToString());
                    dto.Fill("MdeBelPosId", resInfo.MdeBelPosId);

                    if (resInfo.UserDefinedFields.Any())
                    {
                        foreach (UserDefinedField udf in resInfo.UserDefinedFields)
                        {
                            dto.Fill(resInfo.UserDefinedFieldsTableName + "_" + udf.Field, udf.Value);
                        }
                    }


                    // Lagerplaetze-Collection
                    DataContainerSet lagPlatzeDtoSet = new DataContainerSet();
                    // Storage positions become child containers keyed by the Base64 text of their
                    // PlatzHandle.
                    if (resInfo.Lagerplaetze.Any())
                    {
                        foreach (Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition lp in resInfo.Lagerplaetze)
                        {
                            Renlarex.Core.Data.DataContainer dtoLp = new Renlarex.Core.Data.DataContainer();
                            dtoLp.Fill("PlatzHandle", lp.PlatzHandle);
                            dtoLp.Fill("Kurzbezeichnung", lp.Kurzbezeichnung);
                            dtoLp.Fill("PicklistenPositionsHandle", lp.PicklistenPositionsHandle);
                            dtoLp.Fill("Bestand", lp.Bestand);
                            dtoLp.Fill("BestandBuchen", lp.BestandBuchen);
                            dtoLp.Fill("LagerbuchungHandle", lp.LagerbuchungHandle);
                            dtoLp.Fill("LaufendeNummer", lp.LaufendeNummer);
                            dtoLp.Fill("Menge", lp.Menge);
                            dtoLp.Fill("MengeBasis", lp.MengeBasis);
                            dtoLp.Fill("LagerMengeneinheit", lp.Mengeneinheit);

                            dtoLp.KeyValue = lp.PlatzHandle.ToString().Base64Encode();
                            dtoLp.UuidValue = Guid.NewGuid().ToString();

                            if (!lagPlatzeDtoSet.Contains(dtoLp))
                                lagPlatzeDtoSet.Add(dtoLp);
                        }
                    }
                    dto.SetChild("Lagerplaetze", lagPlatzeDtoSet);


                    // LagerplaetzeIds-Collection
                    DataContainerSet lagPlatzeIdsDtoSet = new DataContainerSet();
                    // Each storage place ID becomes a one-field container keyed by the Base64 text
                    // of the ID.
                    if (resInfo.LagerplaetzeIds.Any())
                    {
                        foreach (int platzId in resInfo.LagerplaetzeIds)
                        {
                            Renlarex.Core.Data.DataContainer dtoLp = new Renlarex.Core.Data.DataContainer();
                            dtoLp.Fill("PlatzID", platzId);
                            dtoLp.KeyValue = platzId.ToString().Base64Encode();
                            dtoLp.UuidValue = Guid.NewGuid().ToString();

                            if (!lagPlatzeIdsDtoSet.Contains(dtoLp))
                                lagPlatzeIdsDtoSet.Add(dtoLp);
                        }
                    }
                    dto.SetChild("LagerplaetzeIds", lagPlatzeIdsDtoSet);


                    // Versandeinheiten-Collection
                    DataContainerSet versEinDtoSet = new DataContainerSet();
                    // Shipping units are written as text, keyed by the Base64 text of their value.
                    if (resInfo.Versandeinheiten.Any())
                    {
                        foreach (long versEin in resInfo.Versandeinheiten)
                        {
                            Renlarex.Core.Data.DataContainer dtoVers = new Renlarex.Core.Data.DataContainer();
                            dtoVers.Fill("Versandeinheit", versEin.ToString());

                            dtoVers.KeyValue = versEin.ToString().Base64Encode();
                            dtoVers.UuidValue = Guid.NewGuid().ToString();

                            if (!versEinDtoSet.Contains(dtoVers))
                                versEinDtoSet.Add(dtoVers);
                        }
                    }
                    dto.SetChild("Versandeinheiten", versEinDtoSet);


                    // Verursacher-Collection
                    DataContainerSet verursacherDtoSet = new DataContainerSet();
                    // Each causer becomes a container keyed by the Base64 text of its reservation
                    // ID.
                    if (resInfo.Verursacher.Any())
                    {
                        foreach (ReservierungInfoVerursacher verursacher in resInfo.Verursacher)
                        {
                            Renlarex.Core.Data.DataContainer dtoVerursacher = new Renlarex.Core.Data.DataContainer();
                            dtoVerursacher.Fill("ReservierungsID", verursacher.ReservierungsID);
                            dtoVerursacher.Fill("Type", verursacher.Type);
                            dtoVerursacher.Fill("BelID", verursacher.BelID);
                            dtoVerursacher.Fill("BelPosID", verursacher.BelPosID);
                            dtoVerursacher.Fill("BelPosStID", verursacher.BelPosStID);
                            dtoVerursacher.Fill("VorPosID", verursacher.VorPosID);
                            dtoVerursacher.Fill("MengeBasis", verursacher.MengeBasis);
                            dtoVerursacher.Fill("MengeLager", verursacher.MengeLager);
                            dtoVerursacher.Fill("MengeBasisNks", verursacher.MengeBasisNks);
                            dtoVerursacher.Fill("MengeLagerNks", verursacher.MengeLagerNks);
                            dtoVerursacher.Fill("ErstelltDatum", verursacher.ErstelltDatum);
                            // The container field is named Ablaufdatum while the property is
                            // AblaufDatum; the reader uses the same container name.
                            dtoVerursacher.Fill("Ablaufdatum", verursacher.AblaufDatum);
                            dtoVerursacher.Fill("StatusDatum", verursacher.StatusDatum);
                            dtoVerursacher.Fill("StatusBenutzer", verursacher.StatusBenutzer);
                            dtoVerursacher.Fill("Belegjahr", verursacher.Belegjahr);
                            dtoVerursacher.Fill("Belegnummer", verursacher.Belegnummer);
                            dtoVerursacher.Fill("Kunde", verursacher.Kunde);
                            dtoVerursacher.Fill("KundeMatchcode", verursacher.KundeMatchcode);
                            dtoVerursacher.Fill("Position", verursacher.Position);
                            dtoVerursacher.Fill("Belegart", verursacher.Belegart);
                            dtoVerursacher.Fill("Basismengeneinheit", verursacher.Basismengeneinheit);
                            dtoVerursacher.Fill("Lagermengeneinheit", verursacher.Lagermengeneinheit);


                            dtoVerursacher.KeyValue = verursacher.ReservierungsID.ToString().Base64Encode();
                            dtoVerursacher.UuidValue = Guid.NewGuid().ToString();

                            if (!verursacherDtoSet.Contains(dtoVerursacher))
                                verursacherDtoSet.Add(dtoVerursacher);
                        }
                    }
                    dto.SetChild("Verursacher", verursacherDtoSet);


                    // The info key joins the position key, Charge and Versandeinheit without
                    // separators before Base64 encoding. Example: key K, charge C1 and unit 5 give
                    // the text KC15. The reader deduplicates on Charge and Versandeinheit.
                    dto.KeyValue = string.Format("{0}{1}{2}", key, resInfo.Charge, resInfo.Versandeinheit).Base64Encode();
                    dto.UuidValue = Guid.NewGuid().ToString();

                    // Skipping duplicates relies on DataContainerSet equality, as in the
                    // reservation converter.
                    if (!dtoSet.Contains(dto))
                        dtoSet.Add(dto);
                }

                return dtoSet;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Zurück in Reservierungen
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="dtoReservierungen"></param>
        /// <returns></returns>
        private static ReservierungenList ReservierungenDataContainerToReservierungen(Mandant mandant, DataContainerSet dtoReservierungen)
        {
            try
            {
                // The result stays null for an empty set. Every caller turns that null into an
                // empty list before storing it.
                ReservierungenList resList = null;
                if (dtoReservierungen.Count > 0)
                {
                    resList = new ReservierungenList();
                    // Every entry is cast to DataContainer by the foreach, so a non-container
                    // entry throws here, unlike the uuid lookups, which skip such entries.
                    foreach (Renlarex.Core.Data.DataContainer dto in dtoReservierungen as DataContainerSet)
                    {
                        // Each reservation is created for the client, and every field is read with
                        // the name and value type the outgoing converter used.
                        Reservierung res = new Reservierung(mandant);
                        res.ReservierungsId = ConversionHelper.ToInt32(dto.GetValue<int>("ReservierungsID"));
                        // The stored number is mapped back to the enum; unknown numbers become
                        // Nichts.
                        res.Type = DispositionsTypValueToDispositionsTyp(dto.GetValue<int>("Type"));
                        res.BelId = ConversionHelper.ToInt32(dto.GetValue<int>("BelId"));
                        res.BelPosId = ConversionHelper.ToInt32(dto.GetValue<int>("BelPosId"));
                        res.BelPosStId = ConversionHelper.ToInt32(dto.GetValue<int>("BelPosStId"));
                        res.PlatzID = ConversionHelper.ToInt32(dto.GetValue<int>("PlatzID"));
                        res.VorPosId = ConversionHelper.ToInt32(dto.GetValue<int>("VorPosId"));
                        res.Artikelnummer = ConversionHelper.ToString(dto.GetValue<string>("Artikelnummer"), true);
                        res.AuspraegungId = ConversionHelper.ToInt32(dto.GetValue<int>("AuspraegungId"));
                        res.MengeLager = ConversionHelper.ToDecimal(dto.GetValue<decimal>("MengeLager"));
                        res.MengeBasis = ConversionHelper.ToDecimal(dto.GetValue<decimal>("MengeBasis"));
                        // The stored effect number is mapped back; unknown numbers become Keine.
                        res.ReservierungWirkung = ReservierungWirkungValueToReservierungWirkung(dto.GetValue<int>("ReservierungWirkung"));
                        res.Ablaufdatum = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("Ablaufdatum"));
                        res.Charge = ConversionHelper.ToString(dto.GetValue<string>("Charge"), true);
                        // Versandeinheit arrives as text and is parsed to a 64-bit integer.
                        res.Versandeinheit = Conversion.ToInt64(dto.GetValue<string>("Versandeinheit"));
                        res.Belegjahr = ConversionHelper.ToInt16(dto.GetValue<int>("Belegjahr"));
                        res.StId = ConversionHelper.ToInt32(dto.GetValue<int>("StId"));
                        res.IstGeloescht = ConversionHelper.ToBoolean(dto.GetValue<bool>("IstGeloescht"));
                        res.IstTemporaer = ConversionHelper.ToBoolean(dto.GetValue<bool>("IstTemporaer"));
                        res.ErfassungsKey = ConversionHelper.ToString(dto.GetValue<string>("ErfassungsKey"), true);
                        res.MdeBelId = Conversion.ToInt64(dto.GetValue<string>("MdeBelId"));
                        res.MdeBelPosId = ConversionHelper.ToInt32(dto.GetValue<int>("MdeBelPosId"));
                        res.ErstelltDatum = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("ErstelltDatum"));
                        res.StatusDatum = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("StatusDatum"));
                        res.StatusBenutzer = ConversionHelper.ToString(dto.GetValue<string>("StatusBenutzer"));
                        res.Liefertermin = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("Liefertermin"));

                        // The user-defined field definitions are loaded once per reservation,
                        // using the client's current connection and transaction, and their values
                        // are then filled from the container.
                        res.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), res.UserDefinedFieldsClassName);

                        if (res.UserDefinedFields.Any())
                        {
                            foreach (UserDefinedField udf in res.UserDefinedFields)
                            {
                                // The field type picks the read. Byte fields are read as int and
                                // narrowed with ToInt16, and any other type keeps the value the
                                // provider returned.
                                switch (udf.Type)
                                {
                                    case UserDefinedFieldTypEnum.Bool:
                                        udf.Value = ConversionHelper.ToBoolean(dto.GetValue<bool>(res.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Byte:
                                        udf.Value = ConversionHelper.ToInt16(dto.GetValue<int>(res.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Int:
                                        udf.Value = ConversionHelper.ToInt32(dto.GetValue<int>(res.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Text:
                                        udf.Value = ConversionHelper.ToString(dto.GetValue<string>(res.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Decimal:
                                        udf.Value = ConversionHelper.ToDecimal(dto.GetValue<decimal>(res.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Date:
                                        udf.Value = ConversionHelper.ToDateTime(dto.GetValue<DateTime>(res.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }

                        // Entries are deduplicated by ReservierungsId and the first one wins.
                        // Example: two entries with ID 7 keep only the first. Entries that share
                        // ID 0 also collapse to one.
                        if (!resList.Any(p => p.ReservierungsId == res.ReservierungsId))
                            resList.Add(res);
                    }
                }

                // Either null for an empty set or a list with one entry per distinct ID.
                return resList;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Zurück in ReservierungenInfo
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="dtoReservierungenInfo"></param>
        /// <returns></returns>
        private static ReservierungenInfoList ReservierungenInfoDataContainerToReservierungenInfo(Mandant mandant, DataContainerSet dtoReservierungenInfo)
        {
            try
            {
                // As in the reservation reader, an empty set yields null and the callers replace
                // it with an empty list.
                ReservierungenInfoList resList = null;
                if (dtoReservierungenInfo.Count > 0)
                {
                    resList = new ReservierungenInfoList();
                    foreach (Renlarex.Core.Data.DataContainer dto in dtoReservierungenInfo as DataContainerSet)
                    {
                        ReservierungInfo resInfo = new ReservierungInfo();
                        resInfo.ReservierungsId = ConversionHelper.ToInt32(dto.GetValue<int>("ReservierungsId"));
                        resInfo.Artikelnummer = ConversionHelper.ToString(dto.GetValue<string>("Artikelnummer"), true);
                        resInfo.AuspraegungId = ConversionHelper.ToInt32(dto.GetValue<int>("AuspraegungId"));
                        resInfo.Charge = ConversionHelper.ToString(dto.GetValue<string>("Charge"), true);
                        resInfo.ChargeStatus = ConversionHelper.ToString(dto.GetValue<string>("ChargeStatus"));
                        resInfo.Verfallsdatum = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("Verfallsdatum"));
                        resInfo.Bestand = ConversionHelper.ToDecimal(dto.GetValue<decimal>("Bestand"));
                        resInfo.ReservableBestand = ConversionHelper.ToDecimal(dto.GetValue<decimal>("ReservableBestand"));
                        resInfo.ReservationUsed = ConversionHelper.ToDecimal(dto.GetValue<decimal>("ReservationUsed"));
                        resInfo.Reserved = ConversionHelper.ToDecimal(dto.GetValue<decimal>("Reserved"));
                        resInfo.Reserve = ConversionHelper.ToDecimal(dto.GetValue<decimal>("Reserve"));
                        resInfo.VorPosReserved = ConversionHelper.ToDecimal(dto.GetValue<decimal>("VorPosReserved"));
                        resInfo.VorPosReservationUsed = ConversionHelper.ToDecimal(dto.GetValue<decimal>("VorPosReservationUsed"));
                        resInfo.VorPosMengeOffen = ConversionHelper.ToDecimal(dto.GetValue<decimal>("VorPosMengeOffen"));
                        resInfo.Expires = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("Expires"));
                        resInfo.PlatzID = ConversionHelper.ToInt32(dto.GetValue<int>("PlatzID"));
                        resInfo.Kurzbezeichnung = ConversionHelper.ToString(dto.GetValue<string>("Kurzbezeichnung"), true);
                        resInfo.LagerMengeneinheit = ConversionHelper.ToString(dto.GetValue<string>("LagerMengeneinheit"), true);
                        resInfo.LagerplaetzeBezeichnung = ConversionHelper.ToString(dto.GetValue<string>("LagerplaetzeBezeichnung"), true);
                        resInfo.ChargeProduced = ConversionHelper.ToBoolean(dto.GetValue<bool>("ChargeProduced"));
                        resInfo.Color = ConversionHelper.ToInt32(dto.GetValue<int>("Color"));
                        // ColorNumber is narrowed to Int16, widened back to int and cast to
                        // Farbnummern without a range check.
                        resInfo.ColorNumber = (Farbnummern)(int)ConversionHelper.ToInt16(dto.GetValue<int>("ColorNumber"));
                        resInfo.SollEndTermin = ConversionHelper.ToDateTime(dto.GetValue<DateTime>("SollEndTermin"));
                        resInfo.ErfassungsKey = ConversionHelper.ToString(dto.GetValue<string>("ErfassungsKey"));
                        resInfo.IstTemporaer = ConversionHelper.ToBoolean(dto.GetValue<bool>("IstTemporaer"));
                        // Only the value -1 sets IstDirty, matching the -1/0 encoding on the way
                        // out.
                        resInfo.IstDirty = ConversionHelper.ToInt32(dto.GetValue<int>("abaReservierungDirty")) == -1;
                        resInfo.BestandNichtFreigegeben = ConversionHelper.ToDecimal(dto.GetValue<decimal>("BestandNichtFreigegeben"), true);
                        resInfo.MengeNks = ConversionHelper.ToInt32(dto.GetValue<int>("MengeNks"));

                        // The count is read into a local variable; the causer list itself is
                        // rebuilt from the Verursacher child below.
                        int anzahlVerursacher = ConversionHelper.ToInt32(dto.GetValue<int>("AnzahlVerursacher"));
                        resInfo.Versandeinheit = Conversion.ToInt64(dto.GetValue<string>("Versandeinheit"));
                        resInfo.Belegjahr = ConversionHelper.ToInt32(dto.GetValue<int>("Belegjahr"));
                        resInfo.StId = ConversionHelper.ToInt32(dto.GetValue<int>("StId"));
                        resInfo.MdeBelId = Conversion.ToInt64(dto.GetValue<string>("MdeBelId"));
                        resInfo.MdeBelPosId = ConversionHelper.ToInt32(dto.GetValue<int>("MdeBelPosId"));

                        // The definitions are loaded per info entry through the client's current
                        // connection and transaction.
                        resInfo.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), resInfo.UserDefinedFieldsClassName);

                        if (resInfo.UserDefinedFields.Any())
                        {
                            foreach (UserDefinedField udf in resInfo.UserDefinedFields)
                            {
                                // The type switch works as in the reservation reader, except that
                                // Byte fields are read with GetValue<Int16>.
                                switch (udf.Type)
                                {
                                    case UserDefinedFieldTypEnum.Bool:
                                        udf.Value = ConversionHelper.ToBoolean(dto.GetValue<bool>(resInfo.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Byte:
                                        udf.Value = ConversionHelper.ToInt16(dto.GetValue<Int16>(resInfo.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Int:
                                        udf.Value = ConversionHelper.ToInt32(dto.GetValue<int>(resInfo.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Text:
                                        udf.Value = ConversionHelper.ToString(dto.GetValue<string>(resInfo.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Decimal:
                                        udf.Value = ConversionHelper.ToDecimal(dto.GetValue<decimal>(resInfo.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    case UserDefinedFieldTypEnum.Date:
                                        udf.Value = ConversionHelper.ToDateTime(dto.GetValue<DateTime>(resInfo.UserDefinedFieldsTableName + "_" + udf.Field));
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }

                        // Lagerplaetze-Collection
                        Renlarex.Core.Data.DataContainerSet lagPlatzeDtoSet = dto.GetChild<Renlarex.Core.Data.DataContainerSet>("Lagerplaetze");
                        // A missing child leaves the Lagerplaetze collection as it was created;
                        // the same holds for the other child collections.
                        if (lagPlatzeDtoSet != null)
                        {
                            foreach (Renlarex.Core.Data.DataContainer dtoLp in lagPlatzeDtoSet)
                            {
                                Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition lp = new Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition();
                                lp.PlatzHandle = ConversionHelper.ToInt32(dtoLp.GetValue<int>("PlatzHandle"));
                                lp.Kurzbezeichnung = ConversionHelper.ToString(dtoLp.GetValue<string>("Kurzbezeichnung"));
                                lp.PicklistenPositionsHandle = ConversionHelper.ToInt32(dtoLp.GetValue<int>("PicklistenPositionsHandle"));
                                lp.Bestand = ConversionHelper.ToDecimal(dtoLp.GetValue<decimal>("Bestand"));
                                lp.BestandBuchen = ConversionHelper.ToBoolean(dtoLp.GetValue<bool>("BestandBuchen"));
                                lp.LagerbuchungHandle = ConversionHelper.ToInt32(dtoLp.GetValue<int>("LagerbuchungHandle"));
                                lp.LaufendeNummer = ConversionHelper.ToInt32(dtoLp.GetValue<int>("LaufendeNummer"));
                                lp.Menge = ConversionHelper.ToDecimal(dtoLp.GetValue<decimal>("Menge"));
                                lp.MengeBasis = ConversionHelper.ToDecimal(dtoLp.GetValue<decimal>("MengeBasis"));
                                lp.Mengeneinheit = ConversionHelper.ToString(dtoLp.GetValue<string>("LagerMengeneinheit"));

                                // Whether duplicates are skipped depends on how the collection
                                // compares LagerPosition objects. Each entry is added under its
                                // Kurzbezeichnung.
                                if (!resInfo.Lagerplaetze.Contains(lp))
                                    resInfo.Lagerplaetze.Add(lp, lp.Kurzbezeichnung);
                            }
                        }

                        // LagerplaetzeIds-Collection
                        DataContainerSet lagPlatzeIdsDtoSet = dto.GetChild<Renlarex.Core.Data.DataContainerSet>("LagerplaetzeIds");
                        if (lagPlatzeIdsDtoSet != null)
                        {
                            foreach (Renlarex.Core.Data.DataContainer dtoLp in lagPlatzeIdsDtoSet)
                            {
                                int platzId = ConversionHelper.ToInt32(dtoLp.GetValue<int>("PlatzID"));
                                // Duplicate storage place IDs are added only once.
                                if (!resInfo.LagerplaetzeIds.Contains(platzId))
                                    resInfo.LagerplaetzeIds.Add(platzId);
                            }
                        }


                        // Versandeinheiten-Collection
                        Renlarex.Core.Data.DataContainerSet versEinDtoSet = dto.GetChild<Renlarex.Core.Data.DataContainerSet>("Versandeinheiten");
                        if (versEinDtoSet != null)
                        {
                            foreach (Renlarex.Core.Data.DataContainer dtoVers in versEinDtoSet)
                            {
                                long versEin = Conversion.ToInt64(dtoVers.GetValue<string>("Versandeinheit"));
                                // Shipping units are parsed from text and added only once.
                                if (!resInfo.Versandeinheiten.Contains(versEin))
                                    resInfo.Versandeinheiten.Add(versEin);
                            }
                        }


                        // Verursacher-Collection
                        DataContainerSet verursacherDtoSet = dto.GetChild<Renlarex.Core.Data.DataContainerSet>("Verursacher");
                        if (verursacherDtoSet != null)
                        {
                            foreach (Renlarex.Core.Data.DataContainer dtoVerursacher in verursacherDtoSet)
                            {
                                ReservierungInfoVerursacher verursacher = new ReservierungInfoVerursacher();
                                verursacher.ReservierungsID = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("ReservierungsID"));
                                verursacher.Type = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("Type"));
                                verursacher.BelID = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("BelID"));
                                verursacher.BelPosID = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("BelPosID"));
                                verursacher.BelPosStID = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("BelPosStID"));
                                verursacher.VorPosID = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("VorPosID"));
                                verursacher.MengeBasis = ConversionHelper.ToDecimal(dtoVerursacher.GetValue<decimal>("MengeBasis"));
                                verursacher.MengeLager = ConversionHelper.ToDecimal(dtoVerursacher.GetValue<decimal>("MengeLager"));
                                verursacher.MengeBasisNks = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("MengeBasisNks"));
                                verursacher.MengeLagerNks = ConversionHelper.ToInt32(dtoVerursacher.GetValue<int>("MengeLagerNks"));
                                verursacher.ErstelltDatum = ConversionHelper.ToDateTime(dtoVerursacher.GetValue<DateTime>("ErstelltDatum"));
                                verursacher.AblaufDatum = ConversionHelper.ToDateTime(dtoVerursacher.GetValue<DateTime>("Ablaufdatum"));
                                verursacher.StatusBenutzer = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("StatusBenutzer"));
                                verursacher.StatusDatum = ConversionHelper.ToDateTime(dtoVerursacher.GetValue<DateTime>("StatusDatum"));
                                verursacher.Belegjahr = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Belegjahr"));
                                verursacher.Belegnummer = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Belegnummer"));
                                verursacher.Kunde = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Kunde"));
                                verursacher.KundeMatchcode = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("KundeMatchcode"));
                                verursacher.Position = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Position"));
                                verursacher.Belegart = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Belegart"));
                                verursacher.Basismengeneinheit = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Basismengeneinheit"));
                                verursacher.Lagermengeneinheit = ConversionHelper.ToString(dtoVerursacher.GetValue<string>("Lagermengeneinheit"));

                                // Whether duplicate causers are skipped depends on the equality of
                                // ReservierungInfoVerursacher.
                                if (!resInfo.Verursacher.Contains(verursacher))
                                    resInfo.Verursacher.Add(verursacher);
                            }
                        }


                        // Infos are deduplicated by Charge plus Versandeinheit, the same values
                        // that form the outgoing KeyValue after the position key. Example: two
                        // entries with charge C1 and unit 5 keep only the first.
                        if (!resList.Any(p => p.Charge == resInfo.Charge && p.Versandeinheit == resInfo.Versandeinheit))
                            resList.Add(resInfo);
                    }
                }

                return resList;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Reservierung.Type-Wert von Abbuchung-DataContainer in Abbuchung.Type-Wert umwandeln
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        private static DispositionsTyp DispositionsTypValueToDispositionsTyp(int type)
        {
            // This is the inverse of DispositionsTypToValue. The numbers 0, 1, 70, 80, 81 and 90
            // map to Nichts, Abbuchung, Reservierung, Nachschub, Reserve and BestellteReserve.
            switch (type)
            {
                case 0:
                    return DispositionsTyp.Nichts;
                case 1:
                    return DispositionsTyp.Abbuchung; // 1(Gesamtabbuchung)
                case 70:
                    return DispositionsTyp.Reservierung;
                case 80:
                    return DispositionsTyp.Nachschub;
                case 81:
                    return DispositionsTyp.Reserve;
                case 90:
                    return DispositionsTyp.BestellteReserve;
            }

            // Any other number, for example 50, falls back to Nichts.
            return DispositionsTyp.Nichts;
        }


        /// <summary>
        /// Abbuchung.Type-Wert von Abbuchung-DataContainer in Abbuchung.Type-Wert umwandeln
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        private static int DispositionsTypToValue(DispositionsTyp type)
        {
            // Each mapped enum member yields the number DispositionsTypValueToDispositionsTyp
            // turns back into it, so these members survive a round trip unchanged.
            switch (type)
            {
                case DispositionsTyp.Nichts:
                    return 0;
                case DispositionsTyp.Abbuchung:
                    return 1;
                case DispositionsTyp.Reservierung:
                    return 70;
                case DispositionsTyp.Nachschub:
                    return 80;
                case DispositionsTyp.Reserve:
                    return 81;
                case DispositionsTyp.BestellteReserve:
                    return 90;
            }

            // A member not listed here is written as 0 and comes back as Nichts.
            return 0;
        }


        /// <summary>
        /// Reservierung.ReservierungWirkung-Wert von Reservierung-DataContainer in Reservierung.ReservierungWirkung-Wert umwandeln
        /// </summary>
        /// <param name="wirkung"></param>
        /// <returns></returns>
        private static ReservierungWirkung ReservierungWirkungValueToReservierungWirkung(int wirkung)
        {
            // The numbers -1, 0, 1 and 2 map to NichtErfassbar, Keine, Endgueltig and Temporaer,
            // the inverse of ReservierungWirkungToValue.
            switch (wirkung)
            {
                case -1:
                    return ReservierungWirkung.NichtErfassbar;
                case 0:
                    return ReservierungWirkung.Keine;
                case 1:
                    return ReservierungWirkung.Endgueltig;
                case 2:
                    return ReservierungWirkung.Temporaer;
            }

            // Any other number, for example 3, falls back to Keine.
            return ReservierungWirkung.Keine;
        }


        /// <summary>
        /// Reservierung.ReservierungWirkung-Wert von Reservierung-DataContainer in Reservierung.ReservierungWirkung-Wert umwandeln
        /// </summary>
        /// <param name="wirkung"></param>
        /// <returns></returns>
        private static int ReservierungWirkungToValue(ReservierungWirkung wirkung)
        {
            // Each listed effect yields the number the reverse mapping turns back into it.
            // Example: Temporaer is written as 2 and read back as Temporaer.
            switch (wirkung)
            {
                case ReservierungWirkung.NichtErfassbar:
                    return -1;
                case ReservierungWirkung.Keine:
                    return 0;
                case ReservierungWirkung.Endgueltig:
                    return 1;
                case ReservierungWirkung.Temporaer:
                    return 2;
            }

            // An unlisted effect is written as 0 and therefore comes back as Keine.
            return 0;
        }

        #endregion

        #endregion

    }
}
